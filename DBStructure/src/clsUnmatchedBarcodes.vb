' Maps rows of the UnmatchedBarcodes table to cls_UnmatchedBarcodes objects and builds the SQL
' text that reads and writes that table. Reads pass a WHERE clause to GetSQL_UnmatchedBarcodes,
' run it through the connector's GetDataSet and convert the result with
' Populate_UnmatchedBarcodesList. Writes go through SaveUnmatchedBarcodes, which looks up the ID
' to choose insert or update. Each of those opens a transaction on the shared connector, runs the
' generated statement, and commits or rolls back. Most failures are sent to the connection's
' handler instead of being thrown, so callers get an empty list, a blank object or False.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsUnmatchedBarcodes
    ''' <summary>
    ''' DatasetIsEmpty returns three states. TRUE_condition means no rows, so the list stays empty.
    ''' Only the first table of the dataset is read. If a row fails conversion, for example a NULL
    ''' ID in CLng, the catch reports it and the rows already added are still returned.
    ''' </summary>
    Public Shared Function Populate_UnmatchedBarcodesList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of cls_UnmatchedBarcodes)

        Dim Retr As New List(Of cls_UnmatchedBarcodes)
        Dim typControl As TrueFalseErrorType

        Try
            typControl = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If typControl <> TrueFalseErrorType.Error_Condition Then
                If typControl = TrueFalseErrorType.FALSE_condition Then
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNew As New cls_UnmatchedBarcodes
                        typNew.ID = CLng(dtrRow.Item("ID"))
                        typNew.Barcode = dtrRow.Item("Barcode").ToString
                        typNew.BarcodeScanLogID = CLng(dtrRow.Item("BarcodeScanLogID"))
                        ' ScanWhen may be NULL in the table. In that case the property keeps the
                        ' default the new object already has.
                        If Not IsDBNull(dtrRow.Item("ScanWhen")) Then
                            typNew.ScanWhen = CDate(dtrRow.Item("ScanWhen"))
                        End If
                        Retr.Add(typNew)
                        dtrRow = Nothing
                    Next
                End If
            Else
                ' On Error_Condition, the exception stored on the connector is reported, because
                ' no exception was thrown here.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' Retr becomes True only when both the statement and the commit succeed. Any other outcome
    ''' rolls back and reports the connector's stored error.
    ''' </summary>
    Public Shared Function UpdateUnmatchedBarcodes(typUnmatchedBarcodes As cls_UnmatchedBarcodes, typConnection As IConnectionVars) As Boolean

        Dim Retr As Boolean = False
        Dim sSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' An empty Barcode makes the builder report the problem and return "". That empty text
            ' is still passed to ExecTransaction.
            sSQL = GetSQL_Update_UnmatchedBarcodes(typUnmatchedBarcodes, typConnection)
            Retr = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit's own result replaces Retr, so a failed commit also takes the rollback
            ' path below.
            If Retr Then Retr = typConnection.dbcConnector.CommitTransaction()

            If Not Retr Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    Public Shared Function InsertUnmatchedBarcodes(typUnmatchedBarcodes As cls_UnmatchedBarcodes, typConnection As IConnectionVars) As Boolean

        Dim Retr As Boolean = False
        Dim sSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_UnmatchedBarcodes(typUnmatchedBarcodes, typConnection)
            Retr = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Retr Then Retr = typConnection.dbcConnector.CommitTransaction()

            If Not Retr Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' After the report, the connector's stored error is cleared.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            ' Exceptions from any step, including BeginTransaction, also lead to a rollback.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' GetUnmatchedBarcodes returns a blank object with ID 0 when no row matches. For example, ID 0
    ''' queries "WHERE [ID] = 0", finds nothing and inserts, while an existing ID 15 is updated. The
    ''' lookup also returns a blank object when the lookup fails, and the insert path is then taken.
    ''' The insert does not write ID, so the object's ID is not stored.
    ''' </summary>
    Public Shared Function SaveUnmatchedBarcodes(typUnmatchedBarcodes As cls_UnmatchedBarcodes, typConnection As IConnectionVars) As Boolean
        Dim Retr As Boolean = False
        Dim typOldRecord As cls_UnmatchedBarcodes

        typOldRecord = GetUnmatchedBarcodes(typUnmatchedBarcodes.ID, typConnection)

        If typOldRecord.ID = 0 Then
            Retr = InsertUnmatchedBarcodes(typUnmatchedBarcodes, typConnection)
        Else
            Retr = UpdateUnmatchedBarcodes(typUnmatchedBarcodes, typConnection)
        End If

        Return Retr

    End Function

    ''' <summary>
    ''' The ID column is left out, so the database supplies it. BarcodeScanLogID is appended as a
    ''' bare number. Barcode and ScanWhen are formatted by the connector's Str2SQL and Date2SQL. For
    ''' Barcode "A1" and log 7, the values part reads Str2SQL("A1"), 7, then Date2SQL(ScanWhen).
    ''' </summary>
    Public Shared Function GetSQL_Insert_UnmatchedBarcodes(typUnmatchedBarcodes As cls_UnmatchedBarcodes, typConnection As IConnectionVars) As String

        Dim Retr As String = ""

        Try
            With typUnmatchedBarcodes

                ' In Visual Basic a Nothing string compares equal to "", so a missing Barcode is
                ' rejected here too.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                         "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return Retr
                End If

                Retr = " INSERT INTO [UnmatchedBarcodes] "
                Retr += " ( "
                Retr += "  [Barcode] "
                Retr += ", [BarcodeScanLogID] "
                Retr += ", [ScanWhen] "
                Retr += " ) "
                Retr += " VALUES "
                Retr += " ( "
                Retr += "  " & typConnection.dbcConnector.Str2SQL(.Barcode)
                Retr += ", " & .BarcodeScanLogID
                Retr += ", " & typConnection.dbcConnector.Date2SQL(.ScanWhen)
                Retr += " ) "

            End With

        Catch ex As Exception
            ' When building fails, the caller receives a call to the LogCriticalError procedure
            ' with this method's name, and that call runs instead of the insert.
            Retr = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' All three data columns are overwritten, ScanWhen included, even if it was never set on the
    ''' object. The row is matched by ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Update_UnmatchedBarcodes(typUnmatchedBarcodes As cls_UnmatchedBarcodes, typConnection As IConnectionVars) As String

        Dim Retr As String = ""

        Try
            With typUnmatchedBarcodes

                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                                                         "[Barcode] cannot be empty.", MsgBoxStyle.Critical)
                    Return Retr
                End If

                Retr = " UPDATE [UnmatchedBarcodes] "
                Retr += " SET "
                Retr += " [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                Retr += ", [BarcodeScanLogID] = " & .BarcodeScanLogID
                Retr += ", [ScanWhen] = " & typConnection.dbcConnector.Date2SQL(.ScanWhen)
                Retr += " WHERE "
                Retr += " [ID] "
                Retr += " = "
                ' No validation is done on ID. An ID with no matching row updates nothing.
                Retr &= .ID

            End With

        Catch ex As Exception
            Retr = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' Unlike insert and update, there is no Barcode check here. Only the ID is used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UnmatchedBarcodes(typUnmatchedBarcodes As cls_UnmatchedBarcodes, typConnection As IConnectionVars) As String

        Dim Retr As String

        Try
            Retr = " DELETE [UnmatchedBarcodes] "
            Retr += " WHERE "
            Retr += " [ID] = " & typUnmatchedBarcodes.ID
        Catch ex As Exception
            Retr = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' sCondition is appended as given, so it must carry its own WHERE keyword. An empty value
    ''' selects every row.
    ''' </summary>
    Public Shared Function GetSQL_UnmatchedBarcodes(typConnection As IConnectionVars, Optional sCondition As String = "") As String

        Dim Retr As String

        Try
            Retr = " SELECT "
            Retr += "  [ID] "
            Retr += ", [Barcode] "
            Retr += ", [BarcodeScanLogID] "
            Retr += ", [ScanWhen] "
            Retr += " FROM [UnmatchedBarcodes] "
            Retr += sCondition
        Catch ex As Exception
            Retr = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' The ID becomes a WHERE clause for the string overload. For example, 42 gives " WHERE [ID] =
    ''' 42".
    ''' </summary>
    Public Shared Function GetUnmatchedBarcodes(lUnmatchedBarcodesID As Long, typConnection As IConnectionVars) As cls_UnmatchedBarcodes

        Dim Retr As New cls_UnmatchedBarcodes

        Try
            Retr = GetUnmatchedBarcodes(" WHERE [ID] = " & lUnmatchedBarcodesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' When several rows match, only the first is returned. The query has no ORDER BY, so the
    ''' database decides which row that is.
    ''' </summary>
    Public Shared Function GetUnmatchedBarcodes(sSearchClause As String, typConnection As IConnectionVars) As cls_UnmatchedBarcodes

        Try
            Dim sSQL As String = GetSQL_UnmatchedBarcodes(typConnection, sSearchClause)
            Dim lstUnmatchedBarcodes As List(Of cls_UnmatchedBarcodes) = Populate_UnmatchedBarcodesList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstUnmatchedBarcodes.Count > 0 Then
                Return lstUnmatchedBarcodes(0)
            Else
                Return New cls_UnmatchedBarcodes
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after a caught exception, so errors also yield a blank object with ID 0.
        Return New cls_UnmatchedBarcodes

    End Function

    ''' <summary>
    ''' Errors leave the result as an empty list, unless Populate_UnmatchedBarcodesList returned a
    ''' partial one.
    ''' </summary>
    Public Shared Function GetUnmatchedBarcodesList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_UnmatchedBarcodes)

        Dim Retr As New List(Of cls_UnmatchedBarcodes)

        Try
            Dim sSQL As String = GetSQL_UnmatchedBarcodes(typConnection, sSearchClause)
            Retr = Populate_UnmatchedBarcodesList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Retr

    End Function

    ''' <summary>
    ''' Checks for a duplicate barcode. The query matches rows with the same Barcode and a different
    ''' ID. When editing, pass the record's own ID as lExceptID so it does not match itself. For
    ''' example, saving ID 5 with "X" while row 9 holds "X" gives True. The default 0 excludes only
    ''' rows whose ID is 0.
    ''' </summary>
    Public Shared Function IsExist_UnmatchedBarcodes(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        IsExist_UnmatchedBarcodes = False

        Try
            Dim sSql As String = GetSQL_UnmatchedBarcodes(typConnection, " WHERE [Barcode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            ' FALSE_condition means the dataset has rows, so a matching barcode exists. Errors
            ' return False, which looks the same to the caller as no duplicate.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error_Condition
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name,
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.FALSE_condition
                    Return True
                Case TrueFalseErrorType.TRUE_condition
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
