Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The pick / put-away jobs of RMS transfers ([RMS_PickPutaway]): a transfer saved as pending or
''' complete pick-putaway gets one row for its record and, with descendants, one for each
''' descendant transfer, written in the transfer's batch (clsRMS_Transfers).
''' </summary>
Public Class clsRMS_PickPutaway

  ''' <summary>
  ''' The SQL that writes the pick-putaway row of the transfer sTransferID (an ID or the batch's
  ''' SQL variable): its record, the old and new warehouse / location and the transfer's status.
  ''' </summary>
  Public Shared Function GetSQL_Insert_RMS_PickPutaway(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal sTransferID As String, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typRMS_Transfers
        sSQL = " INSERT INTO [RMS_PickPutaway] " & vbCrLf
        sSQL &= " ( [TransferID], [RecordID], [OldWarehouseID], [OldLocationID], [NewWarehouseID], [NewLocationID], [Status], [UserID], [EntryDate] ) " & vbCrLf
        sSQL &= " VALUES ( " & sTransferID & ", " & CStr(.RecordID) & ", " & CStr(.OldWarehouseID) & ", " & CStr(.OldLocationID)
        sSQL &= ", " & CStr(.NewWarehouseID) & ", " & CStr(.NewLocationID) & ", " & CStr(CInt(.Status)) & ", " & CStr(.UserID) & ", GETDATE() ) " & vbCrLf
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' The SQL that writes a pick-putaway row for each descendant transfer of sTransferID (the
  ''' transfers whose ParentTfrID it is), from their own columns.
  ''' </summary>
  Public Shared Function GetSQL_Insert_Transfer_Descendants(ByVal typRMS_Transfers As cls_RMS_Transfers, ByVal sTransferID As String, ByVal typConnection As IConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " INSERT INTO [RMS_PickPutaway] " & vbCrLf
      sSQL &= " ( [TransferID], [RecordID], [OldWarehouseID], [OldLocationID], [NewWarehouseID], [NewLocationID], [Status], [UserID], [EntryDate] ) " & vbCrLf
      sSQL &= " SELECT [ID], [RecordID], [OldWarehouseID], [OldLocationID], [NewWarehouseID], [NewLocationID], [Status], [UserID], GETDATE() " & vbCrLf
      sSQL &= " FROM [RMS_Transfers] WHERE [ParentTfrID] = " & sTransferID & vbCrLf
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

End Class
