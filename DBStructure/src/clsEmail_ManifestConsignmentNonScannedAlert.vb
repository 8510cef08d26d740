' Builds a pending alert email for one manifest, and later supplies its PDF attachment.
' CreateEmail takes a queued log line whose RefID is a manifest ID. It loads that manifest and the
' alert template, looks up the source depot's addresses, then has GetEmailLogLines fill the log
' line from the template and attach the addresses before the line is saved. GetMailAttachment is
' called separately with the saved line: it reloads the manifest from RefID and renders the report
' into memory under the filename stored in TextField3. Each method reports its own failures
' through the connection's handler and returns False or an empty list instead of throwing.
Imports ManageParameters
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsEmail_ManifestConsignmentNonScannedAlert
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when the filled log line has been saved. Every earlier failure (no
    ''' manifest, invalid template, no depot addresses, or an exception) leaves the result False,
    ''' because Exit Try falls through to the final Return.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim typEmailLogLines As New List(Of cls_EmailLogLines)

            Dim typManifest As cls_TMS_Manifest
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            typManifest = clsTMS_Manifest.GetTMS_Manifest(typEmailLogLine.RefID, typConnection)

            ' An ID below 1 is treated as no manifest existing for the log line's RefID.
            If typManifest.ID < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_45", typEmailLogLine.RefID)), MsgBoxStyle.Critical)
                Exit Try
            End If

            ' The template is looked up by this alert type, with the manifest ID as its reference.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.MANIFESTCONSIGNMENTNONSCANNEDALERT, typManifest.ID, typConnection)

            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then
                Exit Try
            End If

            ' Receivers come from the manifest's FromDepotID, with the template's
            ' ReceiverEmailTypeID passed as the email type. A failed lookup returns an empty list
            ' and so ends in the no-receivers error below.
            typEmailReceivers = Get_Depot_Email(typManifest, typConnection, typEmailTemplate.ReceiverEmailTypeID)

            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_47", typManifest.ManifestNumber)), MsgBoxStyle.Critical)
                Exit Try
            End If

            typEmailLogLines = GetEmailLogLines(typManifest, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

            bResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Fills the incoming log line in place from the template and returns a list holding just that
    ''' line. No receivers gives an empty list. &lt;&lt;MANIFESTNO&gt;&gt; is the only placeholder
    ''' known here, so subject, body and filename can show the manifest number and nothing else.
    ''' Example: subject "Manifest &lt;&lt;MANIFESTNO&gt;&gt;" for manifest number M100 becomes
    ''' "Manifest M100".
    ''' </summary>
    Private Shared Function GetEmailLogLines(typManifest As cls_TMS_Manifest,
                                             typEmailReceivers As List(Of cls_Email),
                                             typEmailTemplate As cls_EmailDocumentTemplate,
                                             typEmailLogLine As cls_EmailLogLines,
                                             typConnection As IConnectionVars) As List(Of cls_EmailLogLines)

        GetEmailLogLines = New List(Of cls_EmailLogLines)

        Try

            If typEmailReceivers.Count < 1 Then Exit Try

            Dim objHashTable As New Hashtable
            objHashTable.Clear()

            objHashTable.Add("<<MANIFESTNO>>", typManifest.ManifestNumber)

            With typEmailLogLine

                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .RefNo = typManifest.ManifestNumber
                .Sender = typEmailTemplate.Sender
                ' Line status and group status both start as pending; the per-address status
                ' further down is resolved through a separate parameter lookup.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PENDING, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PENDING, typConnection)

                ' Replacing Known Keys in Subject
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, objHashTable, typConnection)

                ' Replacing Known Keys in Body
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, objHashTable, True, typConnection)

                ' Replacing Known Keys in filename
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, objHashTable, typConnection)
                ' An empty filename becomes "Report", with no extension added, so the PDF built in
                ' GetMailAttachment gets a name.
                If .TextField3 = "" Then .TextField3 = "Report"

                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            End With

            GetEmailLogLines.Add(typEmailLogLine)

            ' A blank address is reported but does not stop the loop, so the remaining receivers
            ' are still added.
            For Each typEmail As cls_Email In typEmailReceivers

                If Trim(typEmail.EmailAddress) = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_46", typManifest.ManifestNumber)), MsgBoxStyle.Critical)
                Else
                    ' PUT EMAIL WITH STATUS AND NO DETAIL LINE
                    ' WE SAVE AT THE SAME TIME ALL EMAIL ADDRESS
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.PENDING))
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the default addresses of the consignment's sender. On failure the error is reported
    ''' and an empty list comes back.
    ''' </summary>
    Public Shared Function Get_SenderReceiver_Email(typConsignment As cls_TMS_Consignment, typConnection As IConnectionVars) As List(Of cls_Email)

        Get_SenderReceiver_Email = New List(Of cls_Email)

        Try

            Get_SenderReceiver_Email = clsEmail.GetDefaultEmails(ReferenceType.SENDERRECEIVER, typConsignment.SenderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the addresses of the manifest's FromDepotID, passing lEmailTypeID through unchanged.
    ''' An exception yields an empty list.
    ''' </summary>
    Public Shared Function Get_Depot_Email(typManifest As cls_TMS_Manifest, typConnection As IConnectionVars, Optional lEmailTypeID As Long = 0) As List(Of cls_Email)

        Get_Depot_Email = New List(Of cls_Email)

        Try

            Get_Depot_Email = clsEmail.GetEmails(ReferenceType.DEPOT, typManifest.FromDepotID, typConnection, lEmailTypeID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Renders the manifest report into memory and wraps it as one PDF attachment named from
    ''' TextField3. Returns an empty list if the manifest is not found, printing fails or the name
    ''' is empty.
    ''' </summary>
    Public Function GetMailAttachment(typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)

        GetMailAttachment = New List(Of Net.Mail.Attachment)

        Try

            Dim ms As New IO.MemoryStream

            Dim sContentType = "application/pdf"
            Dim sReportName As String

            Dim tReportOutput As enumLANTAVIAFormsOutputDestination

            ' The Select has only Case Else, so every run type gets the same report name and
            ' byte-array output.
            Select Case clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)

                Case Else
                    sReportName = "Manifest Consignments Non Scanned Alert"
                    tReportOutput = enumLANTAVIAFormsOutputDestination.ByteArray

            End Select

            Dim typManifest As cls_TMS_Manifest = clsTMS_Manifest.GetTMS_Manifest(typEmailLogLines.RefID, typConnection)
            If typManifest.ID < 1 Then Exit Try

            'create report
            Dim frm As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.ManifestReconsile)
            ' The report is filtered by ManifestID and written into the memory stream ms, which
            ' becomes the attachment content.
            frm.Criteria("ManifestID") = typManifest.ID
            frm.ReportDestination = tReportOutput
            frm.ReportStream = ms

            ' The empty branch means no attachment is added when Print returns False or no
            ' filename is set.
            If Not frm.Print() Or typEmailLogLines.TextField3 = "" Then

            Else

                Dim ct As New System.Net.Mime.ContentType(sContentType)
                ct.Name = typEmailLogLines.TextField3     'SET THE FILENAME OF THE ATTACHMENT
                ' Rewinds the stream so the attachment reads the report from its first byte rather
                ' than from where writing stopped.
                ms.Position = 0
                Dim a As New Net.Mail.Attachment(ms, ct)
                GetMailAttachment.Add(a)

            End If
            frm.Dispose()
            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally

        End Try

    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' No resources are held, so disposing only sets the flag.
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
