' Sends each SMS log's message through Twilio to every recipient line, then writes the outcome
' back in one batched update per log and hands a table of what was sent to
' clsSendSMS_MessageMedia.PostProcess. The client is initialised once, with the credentials of the
' first log's setup, so every log in the list goes out through that one account and number.
' Sending stops for a log after its first failure.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports Twilio.Rest.Api.V2010.Account

''' <summary>
''' Sends each SMSLog through Twilio (the Twilio package), one message per recipient line, then
''' records the outcome per line as clsSendSMS_MessageMedia does. SMS_SETUP: TextField1 = account
''' SID, Password = auth token, TextField3 = the sending number.
''' </summary>
Public Class clsSendSMS_Twilio
    Implements ISendSMS

    Public ReadOnly Property ProviderCode As String Implements ISendSMS.ProviderCode
        Get
            Return "TWILIO"
        End Get
    End Property

    Public Function SendSMS(lstSMSLog As List(Of cls_SMSLog), typConnection As IConnectionVars) As Boolean Implements ISendSMS.SendSMS
        Dim sSQL As String = ""
        Dim sErrMsg As String = ""
        Try
            ' An empty list makes Item(0) throw, so the error is reported and False is returned.
            Dim smsSetup As cls_Param = clsParamVar.GetClass(typConnection, "SMS_SETUP", lstSMSLog.Item(0)._SMSSetupID, False)
            Twilio.TwilioClient.Init(smsSetup.TextField1, smsSetup.Password)
            Dim objMessageMedia As New clsSendSMS_MessageMedia
            Dim bSend As Boolean

            For Each Line As cls_SMSLog In lstSMSLog
                sErrMsg = ""
                bSend = True
                Dim dtMessages As New DataTable("messages")
                dtMessages.Columns.Add("content", GetType(String))
                dtMessages.Columns.Add("destination_number", GetType(String))

                ' A leftover merge field blocks the whole log, but its recipients are still added
                ' to the table below.
                If Line.Message.Contains("<<") AndAlso Line.Message.Contains(">>") Then
                    sErrMsg = "SMS message still contains one or more mail merge fields: " & Line.Message
                    bSend = False
                End If

                For Each smsLogLine As cls_SMSLogLine In Line.SMSLogLines
                    ' Each recipient is added before the send check, so PostProcess sees every
                    ' number, sent or not.
                    dtMessages.Rows.Add(Line.Message, smsLogLine.TelephoneNo)
                    If Not bSend Then Continue For
                    Try
                        Dim typOptions As New CreateMessageOptions(New Twilio.Types.PhoneNumber(smsLogLine.TelephoneNo))
                        typOptions.From = New Twilio.Types.PhoneNumber(smsSetup.TextField3)
                        typOptions.Body = Line.Message
                        Dim typMessage As MessageResource = MessageResource.Create(typOptions)
                        smsLogLine.ExternalMessageID = typMessage.Sid
                    Catch exSend As Exception
                        sErrMsg = "Failed to send SMS. " & exSend.Message
                        bSend = False
                    End Try
                Next smsLogLine

                ' The log always takes the EMAILLOG_STATUS row whose NumField1 is 3. Its lines
                ' take 1 when every send succeeded and 5 otherwise.
                Dim htParameters As New Hashtable From {{"@LogStatusID", clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 3, ReturnTypes.NumField1, False)}, {"@LogID", Line.ID}, {"@ErrorMessage", sErrMsg},
                                                        {"@LineStatusID", clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", If(bSend, 1, 5), ReturnTypes.NumField1, False)}}
                sSQL = "UPDATE SMSLog SET LastUpdated = GetDate(), StatusID = @LogStatusID WHERE ID = @LogID" & vbCrLf
                For Each smsLogLine As cls_SMSLogLine In Line.SMSLogLines
                    sSQL &= "UPDATE SMSLogLine SET LastUpdated = GetDate(), StatusID = @LineStatusID"
                    If bSend Then
                        sSQL &= ", ExternalMessageID = @ExternalMessageID" & smsLogLine.ID
                        htParameters("@ExternalMessageID" & smsLogLine.ID) = If(smsLogLine.ExternalMessageID, "")
                    Else
                        sSQL &= ", ErrorMessage = @ErrorMessage"
                    End If
                    sSQL &= " WHERE ID = @LineID" & smsLogLine.ID & vbCrLf
                    htParameters("@LineID" & smsLogLine.ID) = smsLogLine.ID
                Next smsLogLine

                ' A failed update is reported, but the loop goes on to the next log.
                If Not typConnection.dbcConnector.ExecSQL(sSQL, htParameters) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If

                objMessageMedia.PostProcess(bSend, Line.ID, dtMessages, sErrMsg, typConnection)
            Next Line

            ' True even when sends failed; only an exception outside the per-recipient Try gives
            ' False.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
