' Loads and saves rows of the ServerSalesOrderBulkPick table as cls_ServerSalesOrderBulkPick
' objects. Reads build a SELECT joined to SalesOrderBulkSlip, run it through the connection's
' connector and map each row in Populate_ServerSalesOrderBulkPickList; the single-record getters
' return the first mapped row or a fresh object. Writes go through SaveServerSalesOrderBulkPick,
' which looks the record up by ID and then inserts or updates, each running one generated
' statement inside its own begin, commit or rollback sequence. Errors go to the connection's
' handler instead of being thrown, so callers see failure only as False, an empty list or a fresh
' object.
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports System.Collections.Generic
Imports LANTAVIA.Enums
Imports System.Reflection
Imports LANTAVIA.Utilities
Imports System.Data

Public Class clsServerSalesOrderBulkPick
    ''' <summary>
    ''' Maps each row of the first table onto a new object, in row order. An empty dataset gives an
    ''' empty list, and a connector error is logged and also gives an empty list. Because the loop
    ''' sits inside the Try, an exception on one row stops the loop and returns only the objects
    ''' added before it.
    ''' </summary>
    Public Shared Function Populate_ServerSalesOrderBulkPickList(
            ByVal dtsDataset As DataSet,
            ByVal typConnection As IConnectionVars
        ) As List(Of cls_ServerSalesOrderBulkPick)

        Dim typResults As New List(Of cls_ServerSalesOrderBulkPick)
        Dim teError As TrueFalseErrorType
        Dim drwRow As DataRow
        Try
            teError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If teError <> TrueFalseErrorType.Error_ Then
                If teError = TrueFalseErrorType.False_ Then
                    For Each drwRow In dtsDataset.Tables(0).Rows
                        Dim typServerSalesOrderBulkPick As New cls_ServerSalesOrderBulkPick
                        typServerSalesOrderBulkPick.ID = drwRow.Item("ID")
                        typServerSalesOrderBulkPick.BulkPickSlipID = drwRow.Item("BulkPickSlipID")
                        typServerSalesOrderBulkPick.DispatchBinID = drwRow.Item("DispatchBinID")
                        typServerSalesOrderBulkPick.Notes = drwRow.Item("Notes").ToString
                        typServerSalesOrderBulkPick.ShortPickFlag = drwRow.Item("ShortPickFlag")
                        ' These underscored fields come from the joined SalesOrderBulkSlip
                        ' columns; they are filled for reading, but the insert and update
                        ' statements never write them.
                        typServerSalesOrderBulkPick._StatusID = drwRow.Item("StatusID")
                        typServerSalesOrderBulkPick._AssignedToID = drwRow.Item("AssignedToID")
                        typServerSalesOrderBulkPick._SlipNumber = drwRow.Item("SlipNumber").ToString
                        typResults.Add(typServerSalesOrderBulkPick)
                    Next
                Else
                    ' No records found
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (typResults)
    End Function
    ''' <summary>
    ''' Runs the generated UPDATE in its own transaction: begin, execute, then commit only if
    ''' execution succeeded. The result is True only when the commit itself also returned True.
    ''' </summary>
    Public Shared Function UpdateServerSalesOrderBulkPick(
            ByVal typServerSalesOrderBulkPick As cls_ServerSalesOrderBulkPick,
            ByVal typConnection As IConnectionVars
        ) As Boolean

        Dim blnResults As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String
            sSQL = GetSQL_Update_ServerSalesOrderBulkPick(typServerSalesOrderBulkPick, typConnection)
            blnResults = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnResults = True Then
                blnResults = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Because CommitTransaction overwrites blnResults, this branch handles a failed commit
            ' as well as a failed execute, rolling back and logging the connector's stored error.
            If blnResults = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (blnResults)
    End Function
    ''' <summary>
    ''' Follows the same begin, execute, commit or rollback sequence as the update, but writes a new
    ''' row. The generated ID is not read back here, so the passed object keeps whatever ID it had.
    ''' </summary>
    Public Shared Function InsertServerSalesOrderBulkPick(
            ByVal typServerSalesOrderBulkPick As cls_ServerSalesOrderBulkPick,
            ByVal typConnection As IConnectionVars
        ) As Boolean

        Dim blnResults As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String
            sSQL = GetSQL_Insert_ServerSalesOrderBulkPick(typServerSalesOrderBulkPick, typConnection)
            blnResults = typConnection.dbcConnector.ExecTransaction(sSQL)
            If blnResults = True Then
                blnResults = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnResults = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Only the insert path clears the connector's stored error after logging it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (blnResults)
    End Function
    ''' <summary>
    ''' Looks the record up by its ID and inserts when the returned object has ID 0, otherwise
    ''' updates. For example, an unsaved object with ID 0 runs WHERE ID = 0, matches no row and is
    ''' inserted, while an object with ID 57 that exists updates row 57. A lookup that fails also
    ''' returns a fresh object, so it is handled the same way as no match.
    ''' </summary>
    Public Shared Function SaveServerSalesOrderBulkPick(
            ByVal typServerSalesOrderBulkPick As cls_ServerSalesOrderBulkPick,
            ByVal typConnection As IConnectionVars
        ) As Boolean
        Dim blnResults As Boolean
        If GetServerSalesOrderBulkPick(" WHERE [ServerSalesOrderBulkPick].[ID] = " & typServerSalesOrderBulkPick.ID, typConnection).ID = 0 Then
            blnResults = InsertServerSalesOrderBulkPick(typServerSalesOrderBulkPick, typConnection)
        Else
            blnResults = UpdateServerSalesOrderBulkPick(typServerSalesOrderBulkPick, typConnection)
        End If
        Return (blnResults)
    End Function
    ''' <summary>
    ''' Builds a literal INSERT for the four stored columns and leaves the ID to the database.
    ''' Numeric values and the flag are concatenated as they are, while Notes goes through Str2SQL.
    ''' For BulkPickSlipID 12 and DispatchBinID 3, the values list starts with 12, 3, followed by
    ''' the converted Notes and then the flag.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ServerSalesOrderBulkPick(
            ByVal typServerSalesOrderBulkPick As cls_ServerSalesOrderBulkPick,
            ByVal typConnection As IConnectionVars
        ) As String

        Dim sReturn As String = ""
        Try
            With typServerSalesOrderBulkPick
                sReturn = " INSERT INTO [ServerSalesOrderBulkPick] "
                sReturn += " ( "
                sReturn += "  [BulkPickSlipID] "
                sReturn += ", [DispatchBinID] "
                sReturn += ", [Notes] "
                sReturn += ", [ShortPickFlag] "
                sReturn += " ) "
                sReturn += " VALUES "
                sReturn += " ( "
                sReturn += "  " & .BulkPickSlipID
                sReturn += ", " & .DispatchBinID
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn += ", " & .ShortPickFlag
                sReturn += " ) "
            End With
        Catch excError As Exception
            ' On failure the caller gets a statement that runs LogCriticalError with this method's
            ' name, rather than an empty or half-built string; the update, delete and select
            ' builders do the same.
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' Rewrites the same four columns for the row whose ID equals the object's ID; the ID itself is
    ''' never changed, and a statement for an ID with no row matches nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_ServerSalesOrderBulkPick(
            ByVal typServerSalesOrderBulkPick As cls_ServerSalesOrderBulkPick,
            ByVal typConnection As IConnectionVars
        ) As String

        Dim sReturn As String = ""
        Try
            With typServerSalesOrderBulkPick
                sReturn = " UPDATE [ServerSalesOrderBulkPick] "
                sReturn += " SET "
                sReturn += " [BulkPickSlipID] = " & .BulkPickSlipID
                sReturn += ", [DispatchBinID] = " & .DispatchBinID
                sReturn += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn += ", [ShortPickFlag] = " & .ShortPickFlag
                sReturn += " WHERE "
                sReturn += " [ID] "
                sReturn += " = "
                sReturn &= .ID
            End With
        Catch excError As Exception
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' Builds a DELETE keyed on ID alone; the statement is only returned here, and running it is
    ''' left to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ServerSalesOrderBulkPick(
            ByVal typServerSalesOrderBulkPick As cls_ServerSalesOrderBulkPick,
            ByVal typConnection As IConnectionVars
        ) As String

        Dim sReturn As String
        Try
            sReturn = " DELETE [ServerSalesOrderBulkPick] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & typServerSalesOrderBulkPick.ID
        Catch excError As Exception
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' The LEFT JOIN keeps pick rows whose BulkPickSlipID matches no SalesOrderBulkSlip, and their
    ''' slip columns come back null. sCondition is appended verbatim after the join, so it must
    ''' start with a space and its own keyword, such as WHERE or ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_ServerSalesOrderBulkPick(
            ByVal typConnection As IConnectionVars,
            Optional sCondition As String = ""
        ) As String

        Dim sReturn As String
        Try
            sReturn = " SELECT "
            sReturn += "  [ServerSalesOrderBulkPick].[ID] "
            sReturn += ", [ServerSalesOrderBulkPick].[BulkPickSlipID] "
            sReturn += ", [ServerSalesOrderBulkPick].[DispatchBinID] "
            sReturn += ", [ServerSalesOrderBulkPick].[Notes] "
            sReturn += ", [ServerSalesOrderBulkPick].[ShortPickFlag] "
            sReturn += " , SalesOrderBulkSlip.SlipNumber "
            sReturn += " , SalesOrderBulkSlip.StatusID AS StatusID "
            sReturn += " , SalesOrderBulkSlip.AssignedToID "
            sReturn += " FROM [ServerSalesOrderBulkPick] "
            sReturn += " LEFT JOIN SalesOrderBulkSlip ON SalesOrderBulkSlip.ID = ServerSalesOrderBulkPick.BulkPickSlipID "
            sReturn += sCondition
        Catch excError As Exception
            sReturn = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' Looks up by BulkPickSlipID rather than by ID; if several rows share a slip, the first one
    ''' returned is used.
    ''' </summary>
    Public Shared Function GetServerSalesOrderBulkPick(
            ByVal lBulkPickSlipID As Long,
            ByVal typConnection As IConnectionVars
        ) As cls_ServerSalesOrderBulkPick
        Dim typReturn As New cls_ServerSalesOrderBulkPick
        Try
            typReturn = GetServerSalesOrderBulkPick(" WHERE [BulkPickSlipID] = " & lBulkPickSlipID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (typReturn)
    End Function
    ''' <summary>
    ''' sSearchClause is placed straight into the SQL. Returns the first mapped row, or a fresh
    ''' object when nothing matches or an error occurs, so the result is never Nothing.
    ''' </summary>
    Public Shared Function GetServerSalesOrderBulkPick(
            ByVal sSearchClause As String,
            ByVal typConnection As IConnectionVars
        ) As cls_ServerSalesOrderBulkPick
        Try
            Dim sSQL As String = GetSQL_ServerSalesOrderBulkPick(typConnection, sSearchClause)
            Dim typResults As List(Of cls_ServerSalesOrderBulkPick) = Populate_ServerSalesOrderBulkPickList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If typResults.Count > 0 Then
                Return (typResults.Item(0))
            End If
            Return (New cls_ServerSalesOrderBulkPick)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (New cls_ServerSalesOrderBulkPick)
    End Function
    ''' <summary>
    ''' Returns every mapped row for the clause in the order the database returned them. After an
    ''' error it returns the rows mapped before the failure, or an empty list, and never Nothing.
    ''' </summary>
    Public Shared Function GetServerSalesOrderBulkPickList(
            ByVal sSearchClause As String,
            ByVal typConnection As IConnectionVars
        ) As List(Of cls_ServerSalesOrderBulkPick)
        Dim typReturn As New List(Of cls_ServerSalesOrderBulkPick)
        Try
            Dim sSQL As String = GetSQL_ServerSalesOrderBulkPick(typConnection, sSearchClause)
            typReturn = Populate_ServerSalesOrderBulkPickList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return (typReturn)
    End Function
End Class
