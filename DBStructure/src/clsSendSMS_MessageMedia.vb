' Sends SMS messages through an HTTP messaging API, then records each outcome in the SMSLog and
' SMSLogLine tables. SendSMS reads one SMS setup parameter, chosen by the first log entry's setup
' ID, and uses it for every entry. For each entry it refills a shared DataSet built by
' InitialiseDataTable, posts it as JSON with Basic authentication, and copies the returned message
' IDs onto the matching lines. It then writes status updates and calls PostProcess. On failure,
' PostProcess emails an HTML summary built by ConvertDataTableToHTML. When the log entry links to
' a manifest or transport document, PostProcess also sets that document line's SMS status through
' a stored procedure.
Imports LANTAVIA.Interfaces
Imports System.Net.Http
Imports System.Text
Imports System.Security.Cryptography
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports Twilio.TwiML.Messaging
Imports CentralHandlerLibrary

Public Class clsSendSMS_MessageMedia
    Implements ISendSMS

    ''' <summary>
    ''' Fixed code that identifies this implementation among the ISendSMS providers.
    ''' </summary>
    Public ReadOnly Property ProviderCode As String Implements ISendSMS.ProviderCode
        Get
            Return "MESSAGEMEDIA"
        End Get
    End Property

#Region "Send message - interface procedure for all other providers"

    'This collection is just used to process the return data
    Private Class cls_SMSResultsClass
        ''' <summary>
        ''' Filled by deserialising the API response body. Only destination_number and message_id of
        ''' each entry are read afterwards.
        ''' </summary>
        Public messages As New List(Of cls_SMSResultsClassLine)
    End Class

    Private Class cls_SMSResultsClassLine
        Public content As String
        Public destination_number As String
        Public format As String
        Public status As String
        Public message_id As String
        Public message_flags As DataTable
    End Class

    ''' <summary>
    ''' Returns True whenever the loop finishes, even if individual sends failed, because per-entry
    ''' failures are recorded in the database instead. Returns False only when an exception escapes,
    ''' after reporting it through Err_Handler. An empty lstSMSLog throws at Item(0) and so returns
    ''' False.
    ''' </summary>
    Public Function SendSMS(lstSMSLog As System.Collections.Generic.List(Of LANTAVIA.Entities.cls_SMSLog), typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean Implements ISendSMS.SendSMS

        Dim sendURL As String = ""
        Dim contentType As String = ""
        Dim json As String = ""
        Dim sSQL As String = ""
        Dim sServiceURL As String = ""
        Dim sErrMsg As String = ""

        Try
            ' A single DataSet is reused for every log entry and emptied at the start of each
            ' pass, so each request carries only that entry's recipients.
            Dim dtSMSmessages As DataSet = InitialiseDataTable(typConnection)
            'Prep the API calls
            Dim smsSetup As cls_Param = clsParamVar.GetClass(typConnection, "SMS_SETUP", lstSMSLog.Item(0)._SMSSetupID, False)

            sServiceURL = smsSetup.TextField2
            If sServiceURL.ToUpper.StartsWith("HTTPS") Then sServiceURL = sServiceURL.Substring(8) 'Remove "https://"
            If sServiceURL.ToUpper.StartsWith("HTTP") Then sServiceURL = sServiceURL.Substring(7) 'Remove "http://"

            Dim myApi As New CommonLibrary.Encryption("CommonLibrary.Encryption")
            myApi.Decrypt(smsSetup.Password)

            sendURL = "https://" & sServiceURL & "/v1/messages"
            Dim bSend As Boolean

            For Each Line As cls_SMSLog In lstSMSLog
                sErrMsg = ""
                bSend = False
                dtSMSmessages.Tables(0).Rows.Clear()
                dtSMSmessages.AcceptChanges()

                ' Adds one row per recipient. Every row carries the same message text and the
                ' format "SMS".
                For Each smsLogLine As LANTAVIA.Entities.cls_SMSLogLine In Line.SMSLogLines
                    Dim row As DataRow
                    row = dtSMSmessages.Tables(0).NewRow
                    row.Item("content") = Line.Message
                    row.Item("destination_number") = smsLogLine.TelephoneNo
                    row.Item("format") = "SMS"
                    dtSMSmessages.Tables(0).Rows.Add(row)
                Next smsLogLine

                ' Text still holding both "<<" and ">>" anywhere counts as an unmerged template.
                ' The non-empty sErrMsg skips the POST, so bSend stays False and every line is
                ' marked failed with this message.
                If Line.Message.Contains("<<") AndAlso Line.Message.Contains(">>") Then
                    sErrMsg = "SMS message still contains one or more mail merge fields: " & Line.Message
                End If

                ' A new client and header are created per log entry. The credentials are
                ' TextField1 and Password joined as "user:password", taken as ASCII bytes and
                ' Base64 encoded.
                Using client As New System.Net.Http.HttpClient
                    contentType = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(smsSetup.TextField1 & ":" & smsSetup.Password))
                    client.DefaultRequestHeaders.Add("Authorization", contentType)
                    If String.IsNullOrEmpty(sErrMsg) Then
                        ' Newtonsoft writes a DataSet as an object keyed by table name. The
                        ' request therefore becomes
                        ' {"messages":[{"content":...,"destination_number":...,"format":"SMS"},...]}.
                        json = JsonConvert.SerializeObject(dtSMSmessages)
                        ' Result blocks the calling thread until the HTTP response arrives.
                        Dim response As HttpResponseMessage = client.PostAsync(sendURL, New StringContent(json, Encoding.UTF8, "application/json")).Result

                        ' Any 2xx status counts as sent, even when the body holds no messages or
                        ' cannot be matched.
                        If response.IsSuccessStatusCode = True Then

                            ' Parse the response body. Blocking!

                            Dim p As cls_SMSResultsClass = JsonConvert.DeserializeObject(Of cls_SMSResultsClass)(response.Content.ReadAsStringAsync().Result)
                            ' Results are matched to lines by exact telephone string. If two lines
                            ' share a number, both receive the ID of the last matching result.
                            ' Lines with no match keep whatever ExternalMessageID they already
                            ' had.
                            If p IsNot Nothing Then
                                If p.messages.Count > 0 Then
                                    For Each line3 As cls_SMSResultsClassLine In p.messages
                                        For Each line2 As cls_SMSLogLine In Line.SMSLogLines
                                            If line2.TelephoneNo = line3.destination_number Then
                                                line2.ExternalMessageID = line3.message_id
                                            End If
                                        Next
                                    Next
                                End If
                            End If
                            bSend = True
                        Else
                            ' StatusCode.ToString gives the enum name, for example "Unauthorized"
                            ' for 401.
                            sErrMsg = "Failed to send SMS. Status Code: " & response.StatusCode.ToString()
                            bSend = False
                        End If

                    End If

                End Using

                sSQL = "UPDATE SMSLog SET LastUpdated = GetDate(), StatusID = " & CStr(clsParamVar.GetID(typConnection, "EMAILLOG_STATUS", 3, ReturnTypes.NumField1, False)) & " WHERE ID = " & Line.ID & vbCrLf
                For Each smsLogLine As LANTAVIA.Entities.cls_SMSLogLine In Line.SMSLogLines
                    sSQL &= "UPDATE SMSLogLine SET LastUpdated = GetDate(), StatusID = "
                    ' Each line gets EMAILLOGDETAIL_STATUS entry 1 plus its external ID when sent,
                    ' or entry 5 plus the error text otherwise.
                    If bSend Then
                        sSQL &= CStr(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 1, ReturnTypes.NumField1, False))
                        sSQL &= ", ExternalMessageID = " & typConnection.dbcConnector.Str2SQL(smsLogLine.ExternalMessageID)
                    Else
                        sSQL &= CStr(clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 5, ReturnTypes.NumField1, False))
                        sSQL &= ", ErrorMessage = " & typConnection.dbcConnector.Str2SQL(sErrMsg)
                    End If
                    sSQL &= " WHERE ID = " & smsLogLine.ID & vbCrLf
                Next smsLogLine

                ' A failed update is reported but does not stop the loop. PostProcess still runs
                ' for this entry.
                If Not typConnection.dbcConnector.ExecSQL(sSQL) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If

                ' Receives the table still holding this entry's recipient rows, which becomes the
                ' body of the failure email.
                PostProcess(bSend, Line.ID, dtSMSmessages.Tables(0), sErrMsg, typConnection)
            Next Line

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' Hashes the ASCII bytes of sText with MD5 and writes each of the 16 bytes as two uppercase
    ''' hex digits, giving 32 characters. Non-ASCII characters become '?' before hashing. On an
    ''' exception it reports the error and returns Nothing.
    ''' </summary>
    Private Function GetMd5HashFor(sText As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim i As Integer

        Try
            Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim bytes As Byte() = ASCIIEncoding.ASCII.GetBytes(sText)
            Dim hash As Byte() = md5.ComputeHash(bytes)
            Dim sbHash As New StringBuilder

            For i = 0 To hash.Length - 1
                sbHash.Append(hash(i).ToString("X2"))
            Next
            Return sbHash.ToString

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Builds an XML literal. Each data row becomes an outer tr containing one nested tr per
    ''' column, with the column name in th and the value in td. A recipient therefore appears as
    ''' vertical name/value pairs, and "destination_number" is shown as "destination number".
    ''' Embedded values are written as escaped text.
    ''' </summary>
    Private Function ConvertDataTableToHTML(ByVal dt As DataTable) As String
        Dim htmlTable = <table border="1px solid #dddddd" padding="8px">
                            <tbody>
                                <%= From row As DataRow In dt.Rows.Cast(Of DataRow)()
                                    Select
                                        <tr>
                                            <%= From col As DataColumn In dt.Columns.Cast(Of DataColumn)()
                                                Select
                                                    <tr>
                                                        <th align="left"><%= col.ColumnName.Replace("_", " ") %></th>
                                                        <td align="left"><%= row(col) %></td>
                                                    </tr>
                                            %>
                                        </tr>
                                %>
                            </tbody>
                        </table>

        Return htmlTable.ToString
    End Function

    ''' <summary>
    ''' Sends the failure email first, so a notification goes out even when the document lookup
    ''' below fails.
    ''' </summary>
    Overloads Sub PostProcess(bSent As Boolean, SMSLogID As Long, dtMessages As DataTable, sErrMsg As String, typConnection As IConnectionVars)

        If Not bSent Then
            Dim sContent As String = ConvertDataTableToHTML(dtMessages)
            SendSMSFailedNotificationEmail(typConnection, sContent, sErrMsg)
        End If

        Dim DocumentTypeID As Long = 0
        Dim DocumentID As Long = 0
        Dim DocumentID_2 As Long = 0

        Try
            ' get DocumentTypeID, DocumentID, DocumentID_2
            Dim sSQL As String = "SELECT ID, DocumentTypeID, DocumentID, DocumentID_2 FROM SMSLog WHERE ID = " & SMSLogID.ToString

            Dim typDataTable As DataTable = typConnection.dbcConnector.GetDataTable(sSQL)

            If typDataTable.Rows.Count > 0 Then

                Dim row As DataRow = typDataTable.Rows.Item(0)

                DocumentTypeID = row.Item("DocumentTypeID")
                DocumentID = row.Item("DocumentID")
                DocumentID_2 = row.Item("DocumentID_2")

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        If DocumentTypeID = 0 Or DocumentID = 0 Or DocumentID_2 = 0 Then Return

        ' DocumentTypeID is mapped through the EXPORT_MAILING_TYPE parameter to choose which
        ' status set applies.
        Dim iEmailExportType As EnumEmailAndExportType = CType(clsParamVar.GetEnum(typConnection, "EXPORT_MAILING_TYPE", DocumentTypeID, ReturnTypes.NumField1, False), EnumEmailAndExportType)

        Select Case iEmailExportType

            Case EnumEmailAndExportType.Manifest

                ' Manifest documents use MANIFEST_SMS_STATUS entries 1 for sent and 0 for failed.
                ' If evaluates only the chosen branch, so one lookup runs.
                Dim NewStatus As Long = CLng(If(bSent, clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 1, ReturnTypes.NumField1, False),
                                                 clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 0, ReturnTypes.NumField1, False)))
                Try
                    Dim sSQL As String = ""
                    ' change the status of the manifestline with ID = DocumentID_2
                    sSQL = "EXEC dbo.UpdateManifestLineSMSStatus " & CStr(DocumentID) _
                        & ", " & CStr(DocumentID_2) & ", " & CStr(NewStatus)

                    If Not clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

                End Try

            Case EnumEmailAndExportType.Transport
                ' Transport documents call the same procedure but use MANIFEST_SMS_STATUS entries
                ' 2 for sent and 3 for failed.
                Dim NewStatus As Long = CLng(If(bSent, clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 2, ReturnTypes.NumField1, False),
                                                    clsParamVar.GetID(typConnection, "MANIFEST_SMS_STATUS", 3, ReturnTypes.NumField1, False)))
                Try
                    Dim sSQL As String = ""
                    ' change the status of the manifestline with ID = DocumentID_2
                    sSQL = "EXEC dbo.UpdateManifestLineSMSStatus " & CStr(DocumentID) _
                    & ", " & CStr(DocumentID_2) & ", " & CStr(NewStatus)

                    ' A False result is reported using the connector's last error. Nothing is
                    ' retried.
                    If Not clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End If

                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

                End Try

            Case Else

                ' no post-processing

        End Select

    End Sub

    ''' <summary>
    ''' Shared, so it needs no instance, only the connection. When SYS_PREFERENCES has no
    ''' SMS_ERROR_EMAIL address, it returns without sending. The sender comes from the EMAIL_SETUP
    ''' parameter linked to the SMS emailing type: its Description is the display name and its
    ''' TextField1 is passed to clsMail.
    ''' </summary>
    Shared Sub SendSMSFailedNotificationEmail(typConnection As IConnectionVars, sContent As String, Optional sFailureReason As String = "")

        Dim sEmailAddress As String = ""
        Dim sEmailSubject As String
        Dim sEmailBody As String
        Dim sSendFrom As String = ""
        Dim sSendFromDisplay As String = ""
        Dim iEmailingSetupID As Long

        Try
            sEmailAddress = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.ByText, "SMS_ERROR_EMAIL").TextField1

            If String.IsNullOrEmpty(sEmailAddress) Then
                Exit Sub 'Nowhere to send the email to
            End If

            'Set the email setup id 
            iEmailingSetupID = CLng(Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE",
                                                                   SearchParam_Types.ByTypeOther_CompanyCarrierFarmVesselAgentID_Text,
                                                                   CStr(eEmailingType.SMS),
                                                                   SearchParam_SortByTypes.ByTypeOther)))

            Dim cSMS_emailSetup As LANTAVIA.Entities.cls_Param = typConnection.prmParameters.GetParamClass("EMAIL_SETUP",
                                                                                SearchParam_SortByTypes.ByID,
                                                                                CStr(iEmailingSetupID))

            sSendFromDisplay = cSMS_emailSetup.Description
            sSendFrom = cSMS_emailSetup.TextField1

            Dim clsMailer As New clsMail(sSendFrom, typConnection)
            sSendFrom = clsMailer.SMTPServer

            'Issue the email
            sEmailSubject = "SMS Delivery Failure"
            ' The body is HTML, using <br> tags, with the table from ConvertDataTableToHTML
            ' appended and the failure reason added only when one was given.
            sEmailBody = "SMS delivery failure to the following recipients: <br><br>" & sContent
            If Not String.IsNullOrEmpty(sFailureReason) Then sEmailBody &= "<br> Failure Reason: " & sFailureReason

            clsMailer.SendMail(sEmailSubject, sEmailBody, sSendFromDisplay, sEmailAddress, "", "", True, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' The DataSet and table are both named "messages" because Newtonsoft uses the table name as
    ''' the JSON key. The column names match the API fields and the fields of
    ''' cls_SMSResultsClassLine.
    ''' </summary>
    Private Function InitialiseDataTable(typConnection As IConnectionVars) As DataSet
        Dim dtTable As New DataTable("messages")

        dtTable.Columns.Add("content", GetType(String))
        dtTable.Columns.Add("destination_number", GetType(String))
        dtTable.Columns.Add("format", GetType(String))

        Dim ds As New DataSet("messages")
        ds.Tables.Add(dtTable)

        Return ds
    End Function

#End Region

End Class
