' Points each sender/receiver listed on a delivery run at that run, or unlinks it when its entry
' is marked deleted. Each one is first checked with clsRecordLock. The run stops and returns False
' at the first lock or update failure, and updates already issued before it have been sent.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary

Public Class clsDeliveryRunSenderReceiver
   Public Shared Function SaveDeliveryRunSenderReceivers(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As IConnectionVars) As Boolean
      Dim sSQL As String
      ' Static in a Shared method, so the lock-type ID is fetched once and reused by every later
      ' call in the process. A zero value triggers another lookup.
      Static lRecordLockType As Long

      Try
         sSQL = ""

         For Each typDeliveryRunSenderReceiver In typDeliveryRun.DeliveryRunSenderReceivers
            If lRecordLockType = 0 Then
               lRecordLockType = clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", 9)
            End If
            ' sSQL is passed into CheckLock and then into the message. Any result other than TRUE,
            ' including an error, is treated as locked.
            If clsRecordLock.CheckLock(lRecordLockType, typDeliveryRunSenderReceiver.SenderReceiverID, False, typConnection, sSQL) <> TrueFalseErrorType.TRUE Then
               typConnection.chlHandler.MLMsg_Handler("clsDeliveryRunSenderReceiver_1", MsgBoxStyle.Exclamation, typDeliveryRunSenderReceiver._SenderReceiverCode, sSQL)
               Return False
            End If

            If typDeliveryRunSenderReceiver._IsDeleted Then
               ' Deleted entries are unlinked by setting DeliveryRunID to 0, not by deleting the
               ' SenderReceiver row.
               sSQL = "UPDATE SenderReceiver SET DeliveryRunID = 0 WHERE ID = " & typDeliveryRunSenderReceiver.SenderReceiverID
            Else
               sSQL = "UPDATE SenderReceiver SET DeliveryRunID = " & typDeliveryRun.ID & " WHERE ID = " & typDeliveryRunSenderReceiver.SenderReceiverID
            End If
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
               Return False
            End If
         Next

         ' Also reached with an empty collection, in which case no lock lookup or update happens.
         Return True
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
         Return False
      End Try
   End Function

End Class
