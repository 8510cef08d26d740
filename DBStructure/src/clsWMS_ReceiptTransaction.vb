' Maps the WMS_ReceiptTransaction table to cls_WMS_ReceiptTransaction objects. One group of
' functions only composes SQL text for select, insert, update and delete; the others run that text
' through the connection's dbcConnector. Reads go from GetWMS_ReceiptTransaction by ID, to the
' search-clause overload, to GetSQL_WMS_ReceiptTransaction, to GetDataSet, and then to
' Populate_WMS_ReceiptTransaction. Writes begin a transaction on dbcConnector, execute one
' generated statement, and then either commit or roll back, so these calls share the connector's
' transaction and error state. When a SQL builder fails, it returns an EXEC LogCriticalError
' statement naming the method instead of an empty string.
Option Explicit On
Imports System.Data.SqlClient
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsWMS_ReceiptTransaction
#Region "Standard table functions - From here..."
    ''' <summary>
    ''' Maps row iRow of the first table into a new object; the default 0 reads the first row and
    ''' iRow 2 reads the third. When the dataset is empty or reports an error, the object comes back
    ''' with its default values.
    ''' </summary>
    Public Shared Function Populate_WMS_ReceiptTransaction(ByVal dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_ReceiptTransaction
        Dim typWMS_ReceiptTransaction As New cls_WMS_ReceiptTransaction
        Try '2.	Populate_WMS_ReceiptTransaction
            Dim rowCurrent As DataRow
            ' DatasetIsEmpty gives three states; the True branch is deliberately empty, so the
            ' default object is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' An iRow past the last row throws here, before any field is set, so the catch
                    ' reports it and an empty object is returned.
                    rowCurrent = dtsDataset.Tables(0).Rows(iRow)
                    With typWMS_ReceiptTransaction
                        ' ID, ReceiptID, TransactionQty and TransactionType are assigned without a
                        ' DBNull check, so a NULL in any of them throws; fields assigned before
                        ' that point keep their values.
                        .ID = rowCurrent.Item("ID")
                        .ReceiptID = rowCurrent.Item("ReceiptID")
                        ' Nullable dates are only copied when present; otherwise the object's
                        ' default date is left in place.
                        If Not IsDBNull(rowCurrent.Item("DocumentDate")) Then .DocumentDate = rowCurrent.Item("DocumentDate")
                        If Not IsDBNull(rowCurrent.Item("TransactionDate")) Then .TransactionDate = rowCurrent.Item("TransactionDate")
                        .TransactionQty = rowCurrent.Item("TransactionQty")
                        .TransactionType = rowCurrent.Item("TransactionType")
                    End With
            End Select
        Catch ex As Exception 'Error handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ReceiptTransaction
    End Function

    ''' <summary>
    ''' Returns True only when both the execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateWMS_ReceiptTransaction(typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, typConnection As IConnectionVars) As Boolean
        ' Update records
        Dim bResult As Boolean = False ' Return value of this function.
        Try
            Dim sSQL As String = "" 'Sql value
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_WMS_ReceiptTransaction(typWMS_ReceiptTransaction, typConnection)
            ' If the builder failed, sSQL holds the LogCriticalError call, and that call is what
            ' gets executed here.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction() 'Commit transaction
            End If


            ' Covers both a failed execute and a failed commit; the error reported is the one the
            ' connector stored.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) ' Handel error in a common way
            End If
        Catch ex As Exception
            ' The rollback is repeated here so that an exception thrown after BeginTransaction
            ' does not leave the transaction open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical) ' Handel error in a common way
        End Try
        Return bResult 'Return value

    End Function

    ''' <summary>
    ''' Uses the same begin, execute, commit or rollback sequence as the update, with the
    ''' object-based insert builder. The new row's ID is not read back, so the passed object's ID is
    ''' left unchanged.
    ''' </summary>
    Public Shared Function InsertWMS_ReceiptTransaction(typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, typConnection As IConnectionVars) As Boolean
        ' Insert records
        Dim bResult As Boolean = False ' Return value of this function.

        Try '3.	WMS_ReceiptTransaction_Insert
            Dim sSQL As String = "" 'Sql value
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_WMS_ReceiptTransaction(typWMS_ReceiptTransaction, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction() 'Commit transaction
            End If


            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) ' Handel error in a common way
                ' Insert clears the connector's stored exception after reporting it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical) ' Handel error in a common way
        End Try
        Return bResult 'Return value

    End Function

    Public Shared Function GetSQL_Insert_WMS_ReceiptTransaction(typBinReceipt As cls_WMS_ProdWHBatchBinReceipt, typTransaction As cls_WMS_StockTransaction, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try '4.	WMS_ReceiptTransaction_SQLInsert
            With typBinReceipt
                sSQL &= " DECLARE @BinReceiptID AS BigInt " & vbNewLine
                sSQL &= " SET @BinReceiptID = "
                ' A known receipt ID is written literally; for example, ID 57 gives SET
                ' @BinReceiptID = 57. An ID of 0 or less falls through to a lookup.
                If .ID > 0 Then
                    sSQL &= "  " & .ID & vbNewLine
                Else
                    ' TOP 1 keeps a single match when several rows qualify. When no row matches,
                    ' the subquery yields NULL, and the insert gets a NULL ReceiptID.
                    sSQL &= " ( SELECT TOP 1 ID " & vbNewLine
                    sSQL &= "   FROM WMS_ProdWHBatchBinReceipt " & vbNewLine
                    sSQL &= "   WHERE ProdWHBatchBinID = " & .ProdWHBatchBinID
                    sSQL &= "   AND ReferenceTypeID = " & .ReferenceTypeID & " AND ReferenceID = " & .ReferenceID & vbNewLine
                    ' Only non-negative receipts are matched on date, and .Date drops the time
                    ' part. Negative receipts match on bin and reference whatever their date.
                    If .NegativeReceiptFlag = YesNoType.No Then sSQL &= " AND ReceiptDate = " & typConnection.dbcConnector.Date2SQL(.ReceiptDate.Date) & vbNewLine
                    ' CInt writes the enum's numeric value so it compares with the stored column.
                    sSQL &= "   AND NegativeReceiptFlag = " & CInt(.NegativeReceiptFlag) & vbNewLine
                    sSQL &= " ) " & vbNewLine
                End If
            End With
            With typTransaction
                sSQL &= " INSERT INTO [WMS_ReceiptTransaction] " & vbNewLine
                sSQL &= " ( "
                sSQL &= "  [ReceiptID] "
                sSQL &= ", [DocumentDate] "
                sSQL &= ", [TransactionDate] "
                sSQL &= ", [TransactionQty] "
                sSQL &= ", [TransactionType] "
                sSQL &= " ) " & vbNewLine
                sSQL &= " VALUES " & vbNewLine
                sSQL &= " ( "
                sSQL &= "  @BinReceiptID "
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                ' Takes the sign from the transaction's Qty and the size from the receipt's
                ' SOHQty. For example, Qty -5 and SOHQty 12 give -1 * 12 = -12. A zero Qty
                ' gives 0.
                sSQL &= ", " & System.Math.Sign(.Qty) * System.Math.Abs(typBinReceipt.SOHQty)
                sSQL &= ", " & .TransactionType
                sSQL &= " ) " & vbNewLine
            End With
        Catch ex As Exception 'Error handler
            ' Returns a logging statement rather than "" so that the caller still executes
            ' something that records the failure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes ReceiptID and TransactionQty exactly as they are held on the object, with no sign or
    ''' size adjustment; InsertWMS_ReceiptTransaction uses this overload.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ReceiptTransaction(typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try '4.	WMS_ReceiptTransaction_SQLInsert
            With typWMS_ReceiptTransaction
                sSQL = " INSERT INTO [WMS_ReceiptTransaction] "
                sSQL &= " ( "
                sSQL &= "  [ReceiptID] "
                sSQL &= ", [DocumentDate] "
                sSQL &= ", [TransactionDate] "
                sSQL &= ", [TransactionQty] "
                sSQL &= ", [TransactionType] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ReceiptID
                ' Dates are formatted through the connector's Date2SQL rather than concatenated
                ' directly.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL &= ", " & .TransactionQty
                sSQL &= ", " & .TransactionType
                sSQL &= " ) "
            End With
        Catch ex As Exception 'Error handler
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all five data columns of the row whose ID matches; if no row has that ID, the
    ''' statement changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ReceiptTransaction(typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try '5.	WMS_ReceiptTransaction_SQLUpdate
            With typWMS_ReceiptTransaction
                sSQL = " UPDATE [WMS_ReceiptTransaction] "
                sSQL &= " SET "
                sSQL &= "  [ReceiptID] = " & .ReceiptID
                sSQL &= ", [DocumentDate] = " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSQL &= ", [TransactionQty] = " & .TransactionQty
                sSQL &= ", [TransactionType] = " & .TransactionType
                sSQL &= " WHERE [ID] = " & .ID
            End With
        Catch ex As Exception 'Error handler
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID only; nothing in this class executes the returned text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ReceiptTransaction(typWMS_ReceiptTransaction As cls_WMS_ReceiptTransaction, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try '6.	WMS_ReceiptTransaction_SQLDelete
            sSQL = " DELETE [WMS_ReceiptTransaction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_ReceiptTransaction.ID
        Catch ex As Exception 'Error handler
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended raw right after FROM, so it must carry its own leading space and
    ''' keyword. For example, " WHERE [ID] = 5" yields ... FROM [WMS_ReceiptTransaction]  WHERE [ID]
    ''' = 5, and the default "" selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ReceiptTransaction(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try '7.	Get_WMS_ReceiptTransaction_SQL
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ReceiptID] "
            sSQL &= ", [DocumentDate] "
            sSQL &= ", [TransactionDate] "
            sSQL &= ", [TransactionQty] "
            sSQL &= ", [TransactionType] "
            sSQL &= " FROM [WMS_ReceiptTransaction] "
            sSQL &= sCondition
        Catch ex As Exception 'Error handler
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the search overload; ID 42 becomes " WHERE [ID]
    ''' = 42".
    ''' </summary>
    Public Shared Function GetWMS_ReceiptTransaction(lWMS_ReceiptTransactionID As Long, typConnection As IConnectionVars) As cls_WMS_ReceiptTransaction
        Dim typWMS_ReceiptTransaction As New cls_WMS_ReceiptTransaction
        Try '8.	Get_WMS_ReceiptTransaction
            typWMS_ReceiptTransaction = GetWMS_ReceiptTransaction(" WHERE [ID] = " & lWMS_ReceiptTransactionID, typConnection)
        Catch ex As Exception 'Error handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ReceiptTransaction
    End Function

    ''' <summary>
    ''' Only the first returned row is mapped, because Populate's iRow defaults to 0, so any further
    ''' matches are ignored. When nothing matches, a fresh default object is returned.
    ''' </summary>
    Public Shared Function GetWMS_ReceiptTransaction(sSearchClause As String, typConnection As IConnectionVars) As cls_WMS_ReceiptTransaction
        Dim typWMS_ReceiptTransaction As New cls_WMS_ReceiptTransaction
        Try '9.	Get_WMS_ReceiptTransaction_BySearch
            Dim sSQL As String = "" 'Sql value
            sSQL = GetSQL_WMS_ReceiptTransaction(typConnection, sSearchClause)
            typWMS_ReceiptTransaction = Populate_WMS_ReceiptTransaction(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception 'Error handler
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ReceiptTransaction
    End Function

#End Region 'Standard table functions - To here...

End Class
