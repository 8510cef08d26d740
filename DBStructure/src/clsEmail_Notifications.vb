' Queues event notification emails and builds their attachments. CreateEmail treats the log line's
' RefID as a notification ID. It turns that notification's recipients into receivers, loads and
' validates the template, and picks the sender. GetEmailLogLines then fills the line from the
' first row of mail-merge data before it is saved. GetNotificationMailAttachment is called later
' with the saved line: it finds the active event setup for the notification's data and delivery
' types, exports one stream per image source field, and can add generic export attachments for the
' event's reference. Failures are reported through the connection's handler and give False or an
' empty list.
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces

Public Class clsEmail_Notifications
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when a non-empty set of log lines has been saved. No recipients, an
    ''' invalid template or no mail-merge row each end with False.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typReceivers As List(Of cls_Email) = New List(Of cls_Email)
            Dim lemails As New List(Of cls_EmailLogLines)

            Dim typNotification As cls_Notification = clsNotification.GetNotification(typEmailLogLine.RefID, typConnection)
            Dim typEvent As cls_Event = clsEvent.GetEvent(typNotification.EventID, typConnection)
            ' Each recipient's Email becomes a receiver without filtering; blank addresses are
            ' dropped later in GetEmailLogLines.
            Dim typRecipients As List(Of cls_NotificationRecipient) = clsNotificationRecipient.GetNotificationRecipientList(" WHERE NotificationID = " & typEmailLogLine.RefID, typConnection)

            For Each typRecipient In typRecipients
                Dim typReceiver As New cls_Email
                typReceiver.EmailAddress = typRecipient.Email
                typReceivers.Add(typReceiver)
            Next

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection)

            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then Exit Try

            If typReceivers.Count < 1 Then Exit Try

            ' Resolves a document-specific sender into _DocumentSenderEmailAddress. The template's
            ' own Sender is used only when that comes back empty and the template's is not.
            ' Example: document sender empty and template Sender set means the template Sender is
            ' kept; if both are empty the sender stays empty.
            bResult = clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typEmailLogLine.RefID, typConnection)

            Dim sSender = typEmailTemplate._DocumentSenderEmailAddress

            If String.IsNullOrEmpty(sSender) AndAlso Not String.IsNullOrEmpty(typEmailTemplate.Sender) Then
                sSender = typEmailTemplate.Sender
            End If

            typEmailTemplate.Sender = sSender

            lemails = GetEmailLogLines(typEmailTemplate, typReceivers, typEmailLogLine, typConnection)

            ' An empty list means no mail-merge row or no receivers, so nothing is saved.
            If lemails.Count < 1 Then
                Return False
            Else
                bResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(lemails, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Fills the incoming log line from the template and returns a list holding just that line. It
    ''' returns an empty list when there are no receivers or no mail-merge row.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typEmailTemplate As cls_EmailDocumentTemplate,
                                             typEmailReceivers As List(Of cls_Email),
                                             typEmailLogLine As cls_EmailLogLines,
                                             typConnection As IConnectionVars) As List(Of cls_EmailLogLines)

        GetEmailLogLines = New List(Of cls_EmailLogLines)

        Try

            If typEmailReceivers.Count < 1 Then Exit Try

            Dim objHashTable As New Hashtable
            Dim dv As DataView = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection)

            ' Each column of the first row becomes a placeholder named by its upper-cased column
            ' name. For example, column "OrderNo" with value 42 turns "<<ORDERNO>>" into "42".
            ' Later rows are ignored, and a DBNull value becomes an empty string.
            If Not dv.Count = 0 Then

                For Each col As DataColumn In dv.Table.Columns
                    objHashTable.Add("<<" & col.ColumnName.ToUpper & ">>", dv(0)(col.ColumnName).ToString)
                Next

                With typEmailLogLine

                    .CC = typEmailTemplate.CCEmail
                    .BCC = typEmailTemplate.BCCEmail
                    .ReplyTo = typEmailTemplate.ReplyTo
                    .Sender = typEmailTemplate.Sender
                    .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PENDING, typConnection)
                    .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PENDING, typConnection)

                    ' Replacing Known Keys in Subject
                    .Subject = typEmailTemplate.Subject
                    .Subject = clsEmail_Common.ReplaceHashValues(.Subject, objHashTable, typConnection)

                    ' Replacing Known Keys in Body
                    .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                    .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, objHashTable, True, typConnection)

                    ' Adding extension to Filename in order to attach it
                    .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, objHashTable, typConnection)
                    ' An empty name stays empty, so nothing is named. The check ignores case, so
                    ' "Report.PDF" stays as it is.
                    If Not .TextField3 = "" AndAlso Not .TextField3.ToUpper.EndsWith(".PDF") Then
                        .TextField3 &= ".pdf"
                    End If

                    .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

                End With

                GetEmailLogLines.Add(typEmailLogLine)

                For Each typEmail As cls_Email In typEmailReceivers

                    ' Blank addresses are skipped without a report; each other receiver is added
                    ' with pending status.
                    If typEmail.EmailAddress.Trim <> "" Then
                        ' PUT EMAIL WITH STATUS AND NO DETAIL LINE
                        ' WE SAVE AT THE SAME TIME ALL EMAIL ADDRESS
                        typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.PENDING))
                    End If

                Next

            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Builds the attachments for a notification log line. Export attachments come only when the
    ''' notification has recipients, notification data exists and the delivery type is ATTACHMENTS.
    ''' Generic attachments are added afterwards when the export mailing type flag is set. If
    ''' lstErrors is not supplied, a local list collects export errors and the caller does not see
    ''' them.
    ''' </summary>
    Public Function GetNotificationMailAttachment(typEmailLogLines As cls_EmailLogLines,
                                                  typConnection As IConnectionVars,
                                                  Optional ByVal sOutputPath As String = "", Optional ByVal lstErrors As List(Of String) = Nothing) As List(Of Net.Mail.Attachment)
        GetNotificationMailAttachment = New List(Of Net.Mail.Attachment)

        Try

            Dim ms As New IO.MemoryStream

            Dim typNotification = clsNotification.GetNotification(typEmailLogLines.RefID, typConnection)
            Dim typEvent = clsEvent.GetEvent(typNotification.EventID, typConnection)
            Dim typNotificationRecipients As List(Of cls_NotificationRecipient) = clsNotificationRecipient.GetNotificationRecipientList(" WHERE NotificationID = " & typEmailLogLines.RefID, typConnection)
            If lstErrors Is Nothing Then
                lstErrors = New List(Of String)
            End If
            Dim eventFieldAvailableList = clsEventFieldAvailable.GetEventFieldAvailableList(" WHERE EventTypeID = " & typEvent.EventTypeID, typConnection)
            ' The setup criteria use the event type plus the notification's data and delivery
            ' types, and require an active setup with TemplateID 0. They narrow by the first
            ' recipient's DebtorID and SenderReceiverID only when each is positive. Example:
            ' DebtorID 5 and SenderReceiverID 0 adds only " AND DebtorID = 5".
            If typNotificationRecipients.Count > 0 Then
                Dim eventFieldSetupListCrit As String = $" WHERE EventTypeID = {typEvent.EventTypeID} AND DataTypeID = {typNotification.NotificationDataTypeID} AND DeliveryTypeID = {typNotification.NotificationDeliveryTypeID} And [Active]=1 AND TemplateID = 0 "
                If typNotificationRecipients.Item(0).DebtorID > 0 Then
                    eventFieldSetupListCrit &= $" AND DebtorID = {typNotificationRecipients.Item(0).DebtorID}"
                End If
                If typNotificationRecipients.Item(0).SenderReceiverID > 0 Then
                    eventFieldSetupListCrit &= $" AND SenderReceiverID = {typNotificationRecipients.Item(0).SenderReceiverID}"
                End If
                Dim eventSetup = clsEventSetup.GetEventSetup(eventFieldSetupListCrit, typConnection)
                Dim eventFieldSetupList = clsEventFieldSetup.GetEventFieldSetupList(" WHERE EventSetupID = " & eventSetup.ID, typConnection)
                ' Field setups are sorted so they reach the export in OrderPosition order.
                If eventFieldSetupList IsNot Nothing AndAlso eventFieldSetupList.Count > 0 Then
                    eventFieldSetupList = eventFieldSetupList.OrderBy(Function(x) x.OrderPosition).ToList
                End If
                Dim notificationDataList = clsEvent.GetNotificationDataForEvent(typEvent, typConnection)
                If notificationDataList IsNot Nothing AndAlso notificationDataList.Count > 0 Then
                    Dim paramNotificationDataTypeValue = ManageParameters.clsParam.GetParam(typNotification.NotificationDataTypeID, "NOTIFICATION_DATATYPE", typConnection.chlHandler)
                    Dim paramNotificationDeliveryTypeValue = ManageParameters.clsParam.GetParam(typNotification.NotificationDeliveryTypeID, "NOTIFICATION_DELIVERYTYPE", typConnection.chlHandler)

                    ' NumField1 of each parameter row is read as the enum value for the data type
                    ' and the delivery type.
                    Dim eNotificationDataType As eNotificationDataType = paramNotificationDataTypeValue.NumField1
                    Dim eNotificationDeliveryType As eNotificationDeliveryType = paramNotificationDeliveryTypeValue.NumField1
                    ' Exit Try leaves the whole method body, so a delivery type other than
                    ' ATTACHMENTS also skips the generic attachments added further down.
                    If eNotificationDeliveryType <> eNotificationDeliveryType.ATTACHMENTS Then Exit Try
                    Dim imageSourceFieldsList As List(Of String) = clsNotificationExport.GetImageSourceFieldList(eNotificationDataType, eventSetup, eventFieldSetupList, eventFieldAvailableList, notificationDataList, typConnection)
                    For Each imageSourceField As String In imageSourceFieldsList
                        Dim sContentType As String
                        ' The image source field is passed to the filename only when there is more
                        ' than one field. With several fields the name can depend on the field; a
                        ' single field is named without it.
                        Dim filename As String = clsNotificationExport.GetNotificationFileName(eventSetup, eventFieldSetupList, eventFieldAvailableList, notificationDataList, typConnection, IIf(imageSourceFieldsList.Count > 1, imageSourceField, Nothing))
                        ms = clsNotificationExport.GetExportStream(eNotificationDataType, eventSetup, eventFieldSetupList, eventFieldAvailableList, notificationDataList, typConnection, lstErrors, imageSourceField)
                        ' The content type follows the data type; any data type not listed is sent
                        ' as text/csv.
                        Select Case eNotificationDataType
                            Case eNotificationDataType.JSON
                                sContentType = "text/json"
                            Case eNotificationDataType.XML
                                sContentType = "text/xml"
                            Case eNotificationDataType.PDF
                                sContentType = "application/pdf"
                            Case eNotificationDataType.JPEG
                                sContentType = "image/jpeg"
                            Case eNotificationDataType.GIF
                                sContentType = "image/gif"
                            Case eNotificationDataType.PNG
                                sContentType = "image/png"
                            Case Else
                                sContentType = "text/csv"
                        End Select
                        ' A Nothing stream from the export adds no attachment for that field.
                        ' Otherwise the stream is rewound so the attachment reads from the start.
                        If ms IsNot Nothing Then
                            ms.Position = 0
                            Dim ct As New System.Net.Mime.ContentType(sContentType)
                            ct.Name = filename
                            Dim objAttachment = New Net.Mail.Attachment(ms, ct)
                            GetNotificationMailAttachment.Add(objAttachment)
                        End If
                    Next

                End If
            End If

            ' The generic builder reads RefID, so RefID is swapped to the event's ReferenceID for
            ' the call. Finally restores it even if the call throws, leaving the log line
            ' unchanged for the caller.
            If clsParamVar.GetFlag(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType) Then
                Using emailGeneric As New clsEmail_Generic
                    Dim orgRefId = typEmailLogLines.RefID
                    typEmailLogLines.RefID = typEvent.ReferenceID
                    Try
                        GetNotificationMailAttachment.AddRange(emailGeneric.GetMailAttachments(typEmailLogLines, typConnection, sOutputPath))
                    Finally
                        typEmailLogLines.RefID = orgRefId
                    End Try
                End Using
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' No resources are held, so disposing only records the flag.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
