' Builds and saves the queued e-mail that asks a sender or receiver to confirm a consignment
' pre-delivery, and renders the confirmation PDF for it. CreateEmail loads the pre-delivery record
' named by the log line's RefID, fetches its template and resolves recipient addresses. It then
' passes everything to GetEmailLogLines, which fills the caller's log line, and saves the result.
' GetMailAttachment reloads the same record from RefID when the mail is sent and prints the
' confirmation form into a memory stream.
Imports System.Data.SqlClient
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Net.Mail
Imports DBConnector.LookupClass
Imports System.Collections.Concurrent
Imports DBStructure.Data
Imports Multilingual.clsMultilingualTranslations
Imports System.IO
Public Class clsEmail_ConsignPreDelivery
    Implements IDisposable

#Region "Public Methods"

    ''' <summary>
    ''' Returns the save result, or False when the record is missing, the template fails validation
    ''' or an exception is logged.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try
            Dim typCNPreDeliv As cls_TMS_CNPreDelivery
            Dim typEmail_Receivers As List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate
            typCNPreDeliv = clsCNPreDelivery.GetTMS_CNPreDelivery(typEmailLogLine.RefID, typConnection)
            ' Only an ID of exactly 0 stops here, unlike the lower-than-1 test in
            ' GetMailAttachment.
            If typCNPreDeliv.ID = 0 Then
                Exit Try
            End If
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(enumEmailAndExportType.RunType_3003_CNPreDeliveryEmailConfirmation, typCNPreDeliv.ID, typConnection)
            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then
                Exit Try
            End If
            ' Addresses of the template's receiver type come first; the defaults are used only
            ' when that lookup returns none.
            typEmail_Receivers = clsEmail.GetEmails(ReferenceType.rtSenderReceiver, typCNPreDeliv.SenderReceiverID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If typEmail_Receivers.Count = 0 Then
                typEmail_Receivers = clsEmail.GetDefaultEmails(ReferenceType.rtSenderReceiver, typCNPreDeliv.SenderReceiverID, typConnection)
            End If
            ' There is no empty-receiver check before this call, so with no addresses an empty
            ' list is handed to the save.
            typEmailLogLines = GetEmailLogLines(typCNPreDeliv, typEmail_Receivers, typEmailTemplate, typEmailLogLine, typConnection)
            Dim blnSaved As Boolean = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

            typEmail_Receivers.Clear()
            ' Clearing the list also empties what was just saved, so it has to stay after the save
            ' call.
            typEmailLogLines.Clear()
            GC.Collect()
            GC.Collect()
            blnResult = blnSaved
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnResult
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Fills the caller's log line in place from the template and returns it as a one-item list, or
    ''' an empty list when there are no receivers or a step throws.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typCNPreDeliv As cls_TMS_CNPreDelivery _
                                             , typEmailReceivers As List(Of cls_Email) _
                                             , typEmailTemplate As cls_EmailDocumentTemplate _
                                             , ByVal typEmailLogLine As cls_EmailLogLines _
                                             , typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If
            Dim oSenderReceiver As clsSenderReceiver = New clsSenderReceiver
            Dim strReference As String = ""
            ' The token table is never filled, so the replace calls below receive no merge values.
            Dim ht As Hashtable = New Hashtable()
            ht.Clear()
            If (typEmailTemplate Is Nothing) Then
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If
            ' This lookup runs before the UseSender flags are read, because the override below
            ' depends on _DocumentSenderEmailAddress.
            clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typCNPreDeliv.ID, typConnection)
            oSenderReceiver.GetDetails(typCNPreDeliv.SenderReceiverID, "", strReference, "", "", AdvancedTextBox.eSearchField.eFTBSearchByRecordID, typConnection.chlHandler)
            With typEmailLogLine
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
                ' RefNo takes the reference text as GetDetails leaves it in strReference, not the
                ' pre-delivery ID.
                .RefNo = strReference
                .Sender = typEmailTemplate.Sender
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail

                ' Each flag equal to 1 replaces its own field. For example, UseSender = 1 with
                ' UseSenderCC = 0 changes Sender but keeps the template's CC.
                If typEmailTemplate._DocumentSenderEmailAddress <> "" Then
                    If typEmailTemplate.UseSender = 1 Then
                        .Sender = typEmailTemplate._DocumentSenderEmailAddress
                    End If
                    If typEmailTemplate.UseSenderCC = 1 Then
                        .CC = typEmailTemplate._DocumentSenderEmailAddress
                    End If
                    If typEmailTemplate.UseSenderBCC = 1 Then
                        .BCC = typEmailTemplate._DocumentSenderEmailAddress
                    End If

                End If
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, ht, typConnection)
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, ht, True, typConnection)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Waiting, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Waiting, typConnection, ReturnTypes.ID)
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, ht, typConnection)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            typEmailLogLines.Add(typEmailLogLine)
            For Each Reciver As cls_Email In typEmailReceivers
                ' A blank address is reported and skipped, while the line itself is still kept.
                If (Reciver.EmailAddress.Trim = "") Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_44", CType(typCNPreDeliv.ID, MsgBoxStyle), Reciver.EmailAddress)
                Else
                    typEmailLogLine.AddNewAddress(Reciver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Waiting, ReturnTypes.Code))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typEmailLogLines
    End Function
    ''' <summary>
    ''' Returns an empty list when the pre-delivery record is missing or printing fails. Otherwise
    ''' it returns one PDF attachment with a fixed name.
    ''' </summary>
    Public Function GetMailAttachment(typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Attachment)
        Dim arrAttachments As New List(Of Attachment)
        Try
            Dim ms As New MemoryStream
            Dim strAttachmentFileName As String = ""
            Dim strContentType As String = ""
            Dim oEmailLineType As enumEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)
            Dim typCNPreDeliv As cls_TMS_CNPreDelivery
            typCNPreDeliv = clsCNPreDelivery.GetTMS_CNPreDelivery(typEmailLogLines.RefID, typConnection)
            If typCNPreDeliv.ID < 1 Then
                Exit Try
            End If
            Dim blnresult As Boolean
            ' The form manager is disposed inside the With block, but the stream is not, because
            ' the attachment reads it later.
            With New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.ConsignmentPreDeliveryConfirmation)
                .Criteria("CNPreDeliveryID") = typCNPreDeliv.ID
                .ReportDestination = enumLANTAVIAFormsOutputDestination.Stream
                .ReportStream = ms
                blnresult = .Print
                .Dispose()
            End With

            strAttachmentFileName = "Confirmation request.pdf"
            strContentType = "application/pdf"

            If blnresult And (strAttachmentFileName <> "") Then
                Dim ct As New System.Net.Mime.ContentType(strContentType)
                Dim attach As Attachment
                ct.Name = strAttachmentFileName
                ' The stream is rewound so the attachment starts at the first byte of the printed
                ' PDF.
                ms.Position = 0
                attach = New Attachment(ms, ct)
                arrAttachments.Add(attach)
            End If
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return arrAttachments
    End Function

#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' No resources are held, so this flag is the only state that Dispose changes.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
