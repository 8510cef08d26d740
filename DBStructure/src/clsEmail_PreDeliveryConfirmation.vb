' Builds a pending email log entry for a pre-delivery confirmation, and produces the confirmation
' report when that email is sent. CreateEmail loads the confirmation named by the log line's RefID
' and fetches and validates its template. It then picks receivers, fills the caller's log line
' through GetEmailLogLines and saves it. GetMailAttachment later reads the same RefID, plus the
' filename that GetEmailLogLines stored in TextField3. It runs the report and either appends HTML
' to the body or returns a PDF attachment backed by an in-memory stream. Each method reports
' exceptions to the connection's error handler and returns its default value instead of throwing.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.IO

Public Class clsEmail_PreDeliveryConfirmation
    Implements IDisposable


    ''' <summary>
    ''' Returns False when no confirmation is found, when an exception occurs or when saving fails;
    ''' otherwise it returns the result of SaveOrUpdateEmailLogLines.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As cls_EmailDocumentTemplate
            Dim typEmailReceivers As List(Of cls_Email)

            Dim typPDConfirm As cls_TMS_PreDeliveryConfirmation = clsPreDeliveryConfirmation.GetTMS_PreDeliveryConfirmation(typEmailLogLine.RefID, typConnection)
            ' An ID of 0 means RefID matched no confirmation, so nothing is saved and the result
            ' stays False.
            If typPDConfirm.ID = 0 Then Exit Function
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PreDeliveryConfirmation, typPDConfirm.ID, typConnection, False, 0)
            clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection)
            ' The template's ReceiverEmailTypeID chooses which of the sender/receiver's addresses
            ' are used; the callee falls back to default addresses when that gives none.
            typEmailReceivers = GetPreDeliveryConfirmation_ReceiverEmail(typPDConfirm, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            typEmailLogLines = GetEmailLogLines(typPDConfirm, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            ' The list holds either the caller's single log line with its added addresses, or
            ' nothing when there were no receivers.
            Dim bSaved As Boolean = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)
            typEmailReceivers.Clear()
            typEmailLogLines.Clear()
            GC.Collect()
            GC.Collect()
            CreateEmail = bSaved
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's typEmailLogLine in place and returns a list containing only that object.
    ''' With no receivers it returns an empty list and leaves the line untouched.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typPDConfirm As cls_TMS_PreDeliveryConfirmation, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        GetEmailLogLines = New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Function
            Dim hTable As New Hashtable
            hTable.Clear()

            ' The same placeholder table is applied to the subject, the body and the attachment
            ' filename below; the manifest number comes from a lookup by ManifestID.
            hTable.Add("<<MANIFESTNO>>", clsTMS_Manifest.GetTMS_Manifest(typPDConfirm.ManifestID, typConnection, False).ManifestNumber)
            hTable.Add("<<SENDERRECEIVER>>", typPDConfirm._SenderReceiverName)
            ' A missing template is replaced by a blank one so the sender lookup and field copies
            ' below still have an object to work on.
            If typEmailTemplate Is Nothing Then
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If

            clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typPDConfirm.ID, typConnection)

            With typEmailLogLine
                .Sender = typEmailTemplate.Sender
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                ' The document sender's address only overrides a field when it is non-empty and
                ' the matching flag equals 1. For example, UseSenderCC = 1 replaces the template's
                ' CC value outright rather than adding to it.
                If typEmailTemplate._DocumentSenderEmailAddress <> "" Then
                    If typEmailTemplate.UseSender = 1 Then .Sender = typEmailTemplate._DocumentSenderEmailAddress
                    If typEmailTemplate.UseSenderCC = 1 Then .CC = typEmailTemplate._DocumentSenderEmailAddress
                    If typEmailTemplate.UseSenderBCC = 1 Then .BCC = typEmailTemplate._DocumentSenderEmailAddress
                End If
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typPDConfirm._SenderReceiverName
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, hTable, typConnection)
                ' Unlike the subject and filename calls, the body call passes an extra True
                ' argument.
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, hTable, True, typConnection)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ReturnTypes.ID)
                ' TextField3 carries the attachment filename to GetMailAttachment, which adds
                ' ".pdf" when missing.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, hTable, typConnection)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            GetEmailLogLines.Add(typEmailLogLine)

            For Each typDocEmail In typEmailReceivers
                ' Blank addresses are reported through the message handler and skipped. The line
                ' is still returned even if every address is skipped.
                If typDocEmail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typPDConfirm.ID, {typDocEmail.EmailAddress})
                    Continue For
                End If
                ' Each address is added with the pending status value read from the
                ' EMAILLOGDETAIL_STATUS parameter.
                typEmailLogLine.AddNewAddress(typDocEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ReturnTypes.NumField1, False))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Unlike the other members this is an instance method. Case Else handles every run type the
    ''' same way, and an unknown confirmation yields an empty list.
    ''' </summary>
    Public Function GetMailAttachment(typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        GetMailAttachment = New List(Of Net.Mail.Attachment)
        Try
            Dim lRefID As Long = typEmailLogLines.RefID
            Dim bApplied As Boolean = False
            ' The PDF stream becomes the content of the returned Attachment, which reads it when
            ' the message is sent, so it is left open here.
            Dim mStream_PreDeliveryConfirmation As New MemoryStream
            Dim mStream_GoodsReceiptNotesEvacReceive As New MemoryStream
            Dim attachFilename As String = ""
            Dim attachFilemime As String = ""

            Select Case clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)
                Case Else ' PreDeliveryConfirmation
                    ' attachments from TextField 3

                    Dim typPreDeliveryConfirmation As cls_TMS_PreDeliveryConfirmation = clsPreDeliveryConfirmation.GetTMS_PreDeliveryConfirmation(typEmailLogLines.RefID, typConnection)
                    If typPreDeliveryConfirmation.ID < 1 Then Exit Function
                    attachFilename = typEmailLogLines.TextField3
                    ' Used when the log line has no stored filename.
                    If attachFilename.Trim = "" Then attachFilename = "Confirmation request.pdf"
                    ' The check ignores case. "Confirm 12" becomes "Confirm 12.pdf", and
                    ' "Confirm.PDF" stays as it is.
                    If Not attachFilename.ToUpper.EndsWith(".PDF") Then attachFilename = attachFilename + ".pdf"
                    attachFilemime = "application/pdf"

                    ' When the client preference is Yes, the report is rendered twice: as HTML for
                    ' the body and as PDF for the attachment.
                    If clsClientPreferences.GetClientPrefDefaultID("PRE_DELIV_EMAIL_HTML_PDF", typConnection) = clsYesNoVar.Yes(typConnection) Then
                        'convert Report as HTML to email body
                        With New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.PredeliveryHTML)
                            .ReportDestination = enumLANTAVIAFormsOutputDestination.Stream_HTML
                            .Criteria("ManifestID") = typPreDeliveryConfirmation.ManifestID
                            .Criteria("SenderReceiverID") = typPreDeliveryConfirmation.SenderReceiverID
                            .ReportStream = mStream_GoodsReceiptNotesEvacReceive
                            bApplied = .Print
                            .Dispose()
                        End With
                        ' Rewinding lets the reader start at the beginning of what Print wrote
                        ' into the stream.
                        mStream_GoodsReceiptNotesEvacReceive.Position = 0
                        If bApplied Then
                            Dim strBody As String = ""
                            ' Disposing the reader also closes the HTML stream, which is not used
                            ' again.
                            Using reader As New StreamReader(mStream_GoodsReceiptNotesEvacReceive, System.Text.Encoding.UTF8)
                                strBody = reader.ReadToEnd()
                            End Using 'reader
                            ' The report HTML goes after a CR/LF pair, following the template body
                            ' that was already filled in.
                            typEmailLogLines.Emailbody += Chr(13) + Chr(10) + strBody
                        End If
                        'convert report as PDF  to attachment
                        With New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Predelivery)
                            .ReportDestination = enumLANTAVIAFormsOutputDestination.Stream_PDF
                            .Criteria("ManifestID") = typPreDeliveryConfirmation.ManifestID
                            .Criteria("SenderReceiverID") = typPreDeliveryConfirmation.SenderReceiverID
                            .ReportStream = mStream_PreDeliveryConfirmation
                            bApplied = .Print
                            ' Rewound so the attachment reads the PDF from its first byte.
                            mStream_PreDeliveryConfirmation.Position = 0
                            ' Destination was set to Stream_PDF just above, so in practice only
                            ' bApplied decides whether the attachment is added.
                            If bApplied And .ReportDestination <> enumLANTAVIAFormsOutputDestination.Stream_HTML Then
                                Dim contentDispositionPDF As New Net.Mime.ContentType(attachFilemime)
                                contentDispositionPDF.Name = attachFilename
                                Dim subPDFdata As New Net.Mail.Attachment(mStream_PreDeliveryConfirmation, contentDispositionPDF)
                                GetMailAttachment.Add(subPDFdata)
                            End If
                            .Dispose()
                        End With

                    Else

                        'convert Report as PDF  to attachment
                        With New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Predelivery)
                            ' If the report object already targets HTML, that destination is kept
                            ' and the output is appended to the body below instead of being
                            ' attached.
                            If .ReportDestination <> enumLANTAVIAFormsOutputDestination.Stream_HTML Then .ReportDestination = enumLANTAVIAFormsOutputDestination.Stream_PDF
                            .Criteria("ManifestID") = typPreDeliveryConfirmation.ManifestID
                            .Criteria("SenderReceiverID") = typPreDeliveryConfirmation.SenderReceiverID
                            .ReportStream = mStream_PreDeliveryConfirmation
                            bApplied = .Print
                            mStream_PreDeliveryConfirmation.Position = 0
                            ' The HTML branch appends the stream contents without checking
                            ' bApplied.
                            If .ReportDestination = enumLANTAVIAFormsOutputDestination.Stream_HTML Then
                                Dim strBody As String = ""
                                Using reader As New StreamReader(mStream_PreDeliveryConfirmation, System.Text.Encoding.UTF8)
                                    strBody = reader.ReadToEnd()
                                End Using 'reader
                                typEmailLogLines.Emailbody += Chr(13) + Chr(10) + strBody
                            Else
                                If bApplied Then
                                    Dim contentDispositionPDF As New Net.Mime.ContentType(attachFilemime)
                                    contentDispositionPDF.Name = attachFilename
                                    Dim subPDFdata As New Net.Mail.Attachment(mStream_PreDeliveryConfirmation, contentDispositionPDF)
                                    GetMailAttachment.Add(subPDFdata)
                                End If
                            End If
                            .Dispose()
                        End With
                    End If
            End Select
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Uses the template's receiver email type when it is above 0. If that gives no addresses, or
    ''' the type is 0, the sender/receiver's default addresses are used instead. An exception leaves
    ''' an empty list.
    ''' </summary>
    Public Shared Function GetPreDeliveryConfirmation_ReceiverEmail(typPDConfirm As cls_TMS_PreDeliveryConfirmation, typConnection As IConnectionVars, Optional lReceiverEmailTypeID As Long = 0) As List(Of cls_Email)
        GetPreDeliveryConfirmation_ReceiverEmail = New List(Of cls_Email)
        Try
            'Get receiver's email type from Templates tab
            If lReceiverEmailTypeID > 0 Then GetPreDeliveryConfirmation_ReceiverEmail = clsEmail.GetEmails(ReferenceType.SenderReceiver, typPDConfirm.SenderReceiverID, typConnection, lReceiverEmailTypeID)
            ' If no Template Receiver email, get the Default Receiver email
            If GetPreDeliveryConfirmation_ReceiverEmail.Count = 0 Then GetPreDeliveryConfirmation_ReceiverEmail = clsEmail.GetDefaultEmails(ReferenceType.SenderReceiver, typPDConfirm.SenderReceiverID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call; the class holds no resources, so disposal does nothing else.
    ''' </summary>
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
