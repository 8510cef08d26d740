Imports LANTAVIA.Enums
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Reflection


''' <summary>
''' Data-access helpers for the ServerCustomerOrderBulkPick table. Every member is Shared and
''' takes the connection whose connector runs the SQL and whose handler receives each error, so
''' failures are reported through the handler and not returned as exceptions.
''' </summary>
Public Class clsServerCustomerOrderBulkPick

#Region "Basic Getters and Setters Functions for Entity cls_ServerCustomerOrderBulkPick"
    ' This Function takes in a DataSet of table ServerCustomerOrderBulkPick and returns a List of cls_ServerCustomerOrderBulkPick entities
    Public Shared Function Populate_ServerCustomerOrderBulkPickList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ServerCustomerOrderBulkPick)
        ' Every path through this function returns this same list, so an empty result stands
        ' both for no rows and for a failed read.
        Dim typServerCustomerOrderBulkPickList As New List(Of cls_ServerCustomerOrderBulkPick)
        Dim eEmptyDataSet As TrueFalseErrorType

        Try
            eEmptyDataSet = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' DatasetIsEmpty answers Yes, No or Error. Yes leaves the list empty, while Error
            ' reports the exception stored on the connector, since there is no exception
            ' object here.
            If eEmptyDataSet <> TrueFalseErrorType.Error Then
                If eEmptyDataSet = TrueFalseErrorType.No Then
                    'If there are entries in the collection Then loop through and populate every entry into a list of cls_ServerCustomerOrderBulkPick
                    Dim dRow As DataRow
                    ' Only the first table is read, and columns are looked up by name, so the
                    ' SELECT built below must keep these column names. A NULL in a numeric
                    ' column makes CLng or CInt throw, and the catch then returns only the
                    ' rows added before that one.
                    For Each dRow In dtsDataset.Tables(0).Rows
                        Dim typServerCustomerOrderBulkPick As New cls_ServerCustomerOrderBulkPick
                        typServerCustomerOrderBulkPick.ID = CLng(dRow("ID"))
                        typServerCustomerOrderBulkPick.BulkPickSlipID = CLng(dRow("BulkPickSlipID"))
                        typServerCustomerOrderBulkPick.DispatchBinID = CLng(dRow("DispatchBinID"))
                        ' ToString turns a NULL Notes into an empty string instead of
                        ' throwing.
                        typServerCustomerOrderBulkPick.Notes = dRow("Notes").ToString
                        typServerCustomerOrderBulkPick.ShortPickFlag = CInt(dRow("ShortPickFlag"))
                        typServerCustomerOrderBulkPickList.Add(typServerCustomerOrderBulkPick)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            'show any error that may have occurred And return the list 
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typServerCustomerOrderBulkPickList
    End Function

    ' This Function takes in a cls_ServerCustomerOrderBulkPick and updates the correct row in the database
    Public Shared Function UpdateServerCustomerOrderBulkPick(ByVal typServerCustomerOrderBulkPick As cls_ServerCustomerOrderBulkPick, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Becomes True only when both the statement and the commit succeed.
        Dim bCommitted As Boolean = False

        Try
            'Start db transaction
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_ServerCustomerOrderBulkPick(typServerCustomerOrderBulkPick, typConnection)
            ' The transaction wraps a single UPDATE. A False result skips the commit and leads
            ' to the rollback below.
            bCommitted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bCommitted Then
                'Commit the transaction
                bCommitted = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Reached both when the statement failed and when the commit itself failed, so
            ' either case is rolled back and reported.
            If Not bCommitted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Some kind of error occurred. Roll back the transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCommitted
    End Function

    ' This Function takes in a cls_ServerCustomerOrderBulkPick and Inserts a row in the database
    Public Shared Function InsertServerCustomerOrderBulkPick(ByVal typServerCustomerOrderBulkPick As cls_ServerCustomerOrderBulkPick, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Becomes True only when both the statement and the commit succeed.
        Dim bCommitted As Boolean = False

        Try
            'Start db transaction
            typConnection.dbcConnector.BeginTransaction()

            ' ID is not in the column list, so the stored row's ID is not taken from the
            ' entity, and the entity's ID is not changed here.
            Dim sSQL As String = GetSQL_Insert_ServerCustomerOrderBulkPick(typServerCustomerOrderBulkPick, typConnection)
            bCommitted = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit the transaction if no errors occurred
            If bCommitted Then
                bCommitted = typConnection.dbcConnector.CommitTransaction()
            End If

            ' If an error occurred then handle it
            If Not bCommitted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been passed to the
                ' handler.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            'Some kind of error occurred. Roll back the transaction
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCommitted
    End Function

    ' This Function takes in a cls_ServerCustomerOrderBulkPick and checks if it already exists in the database
    ' If it exists Then it updates the row otherwise it inserts it as a new row
    Public Shared Function SaveServerCustomerOrderBulkPick(ByVal typServerCustomerOrderBulkPick As cls_ServerCustomerOrderBulkPick, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Insert is chosen only when the lookup result has ID 0, and any other ID goes to
        ' Update. An entity with ID 57 that ends up in Insert is stored without that ID,
        ' because the insert leaves ID out.
        If GetServerCustomerOrderBulkPick(typServerCustomerOrderBulkPick.ID, typConnection).ID = 0 Then
            Return InsertServerCustomerOrderBulkPick(typServerCustomerOrderBulkPick, typConnection)
        Else
            Return UpdateServerCustomerOrderBulkPick(typServerCustomerOrderBulkPick, typConnection)
        End If
    End Function

    ' This Function takes in a cls_ServerCustomerOrderBulkPick and returns an SQL Statement to insert it in the database
    Public Shared Function GetSQL_Insert_ServerCustomerOrderBulkPick(ByVal typServerCustomerOrderBulkPick As cls_ServerCustomerOrderBulkPick, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typServerCustomerOrderBulkPick
                strSQL = " INSERT INTO [ServerCustomerOrderBulkPick] "
                strSQL += " ( "
                strSQL += "  [BulkPickSlipID] "
                strSQL += ", [DispatchBinID] "
                strSQL += ", [Notes] "
                strSQL += ", [ShortPickFlag] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' The numeric fields are written as literals, and only Notes passes through
                ' Str2SQL. For BulkPickSlipID 12, DispatchBinID 3 and ShortPickFlag 1, the
                ' values read 12, 3, then the Str2SQL form of Notes, then 1.
                strSQL += "  " & .BulkPickSlipID
                strSQL += ", " & .DispatchBinID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL += ", " & .ShortPickFlag
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' If building fails, the returned text is a LogCriticalError call naming this
            ' method, so a caller that executes the result runs that call in place of the
            ' insert.
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' This Function takes in a cls_ServerCustomerOrderBulkPick and returns an SQL Statement to Update it in the database
    Public Shared Function GetSQL_Update_ServerCustomerOrderBulkPick(ByVal typServerCustomerOrderBulkPick As cls_ServerCustomerOrderBulkPick, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typServerCustomerOrderBulkPick
                strSQL = " UPDATE [ServerCustomerOrderBulkPick] "
                strSQL += " SET "
                ' Every column but ID is overwritten from the entity, so fields left unset on
                ' it replace the stored values.
                strSQL += " [BulkPickSlipID] = " & .BulkPickSlipID
                strSQL += ", [DispatchBinID] = " & .DispatchBinID
                strSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL += ", [ShortPickFlag] = " & .ShortPickFlag
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                ' For ID 42 the statement ends with WHERE [ID] = 42.
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    'This Function takes in a cls_ServerCustomerOrderBulkPick And returns an SQL Statement to Delete it in the database
    Public Shared Function GetSQL_Delete_ServerCustomerOrderBulkPick(ByVal typServerCustomerOrderBulkPick As cls_ServerCustomerOrderBulkPick, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strSQL As String

        Try
            ' This only builds the statement and does not run it. Only the entity's ID is
            ' used.
            strSQL = " DELETE [ServerCustomerOrderBulkPick] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typServerCustomerOrderBulkPick.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' This Function returns a string that represent the SQL Statement to get ServerCustomerOrderBulkPick
    Public Shared Function GetSQL_ServerCustomerOrderBulkPick(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String

        Try
            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [BulkPickSlipID] "
            strSQL += ", [DispatchBinID] "
            strSQL += ", [Notes] "
            strSQL += ", [ShortPickFlag] "
            strSQL += " FROM [ServerCustomerOrderBulkPick] "
            ' sCondition is appended as given and must carry its own keyword, as in " WHERE
            ' [BulkPickSlipID] = 12". The default empty condition selects every row.
            strSQL += sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' This Function takes in a ServerCustomerOrderBulkPickID and returns the cls_ServerCustomerOrderBulkPick entity specified by that ID
    Public Shared Function GetServerCustomerOrderBulkPick(ByVal lServerCustomerOrderBulkPickID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ServerCustomerOrderBulkPick
        Dim typServerCustomerOrderBulkPick As New cls_ServerCustomerOrderBulkPick

        Try
            ' For ID 42 the clause passed on is " WHERE [ID] = 42".
            typServerCustomerOrderBulkPick = GetServerCustomerOrderBulkPick(" WHERE [ID] = " & lServerCustomerOrderBulkPickID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typServerCustomerOrderBulkPick
    End Function

    ' This Function takes in a WHERE clause and returns the cls_ServerCustomerOrderBulkPick entity that matches the WHERE clause
    Public Shared Function GetServerCustomerOrderBulkPick(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_ServerCustomerOrderBulkPick
        Try
            'Call function to get SQL To Get the ServerCustomerOrderBulkPick
            Dim strSQL As String = GetSQL_ServerCustomerOrderBulkPick(typConnection, sSearchClause)
            Dim typServerCustomerOrderBulkPickList As List(Of cls_ServerCustomerOrderBulkPick) = Populate_ServerCustomerOrderBulkPickList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            ' Only the first matching row is returned, and without an ORDER BY in the clause
            ' the row that comes first is not fixed. No match gives a new entity.
            If typServerCustomerOrderBulkPickList.Count > 0 Then
                Return typServerCustomerOrderBulkPickList(0)
            End If
            Return New cls_ServerCustomerOrderBulkPick()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_ServerCustomerOrderBulkPick()
    End Function

    ' This Function takes in a WHERE clause and returns the cls_ServerCustomerOrderBulkPick entities that match that WHERE clause
    Public Shared Function GetServerCustomerOrderBulkPickList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_ServerCustomerOrderBulkPick)
        Dim typList As New List(Of cls_ServerCustomerOrderBulkPick)
        Try
            Dim strSQL As String = GetSQL_ServerCustomerOrderBulkPick(typConnection, sSearchClause)
            ' An empty list comes back both when nothing matches and when the read fails.
            typList = Populate_ServerCustomerOrderBulkPickList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typList
    End Function

#End Region
End Class
