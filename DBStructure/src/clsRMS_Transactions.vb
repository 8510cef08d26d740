Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The history of the RMS records ([RMS_Transactions]): one row for each record a transfer moves,
''' written in the same batch as the transfer (clsRMS_Transfers).
''' </summary>
Public Class clsRMS_Transactions

  ''' <summary>
  ''' The SQL that writes a transaction of type eTransactionType for each record the transfer
  ''' sTransferID moves: a direct type (below 100) for the transfer's own record, a descendant type
  ''' (the direct one plus 100) for the records of the transfers whose ParentTfrID it is.
  ''' sTransferID is an ID or the batch's SQL variable (" @TransferID "), spliced into the text
  ''' as clsRMS_Transfers does. The columns are the transfer's own; the code names no others.
  ''' </summary>
  Public Shared Function GetSQL_Insert_Transfer_Transactions(ByVal eTransactionType As eRMS_TransactionType, ByVal sTransferID As String, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " INSERT INTO [RMS_Transactions] " & vbCrLf
      sSQL &= " ( [RecordID], [TransactionType], [TransferID], [WarehouseID], [LocationID], [TransactionDate], [UserID], [EmployeeID], [Details] ) " & vbCrLf
      sSQL &= " SELECT [RecordID], " & CStr(CInt(eTransactionType)) & ", [ID], [NewWarehouseID], [NewLocationID], GETDATE(), [UserID], [EmployeeID], [Details] " & vbCrLf
      sSQL &= " FROM [RMS_Transfers] " & vbCrLf
      If CInt(eTransactionType) > 100 Then
        sSQL &= " WHERE [ParentTfrID] = " & sTransferID & vbCrLf
      Else
        sSQL &= " WHERE [ID] = " & sTransferID & vbCrLf
      End If
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

End Class
