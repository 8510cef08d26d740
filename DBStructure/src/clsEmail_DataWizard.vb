' Turns a queued email log line for a data-wizard report or form into a ready-to-send log line,
' and later rebuilds the matching export as a mail attachment. CreateEmail maps the line's TypeID
' to a run type and loads the report or form by RefID. It requires a task schedule, loads and
' validates the email template, reads recipients from the schedule's config and passes everything
' to the matching GetEmailLogLines overload before saving. The filename written to TextField3
' there, together with the file type held in NumField1, is what GetMailAttachment reads back to
' build the document. Each method catches its own exceptions, reports them through the
' connection's handler and returns its default result.
Imports System.IO
Imports System.Net.Mail
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The class holds only a disposed flag. Every method except GetMailAttachment is Shared, so only
''' attachment building needs an instance, which can be created in a Using block.
''' </summary>
Public Class clsEmail_DataWizard
    Implements System.IDisposable

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean        ' To detect redundant calls

#End Region

    ''' <summary>
    ''' Function that creates email log lines for data wizard reports and forms
    ''' </summary>
    ''' <param name="typEmailLogLine"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean

        ' Stays False unless SaveOrUpdateEmailLogLines runs; every early Exit Try and any caught
        ' exception leave it False.
        Dim blnSuccess As Boolean = False

        Try
            Dim lngReferenceID As Long = typEmailLogLine.RefID
            Dim enmRunType As EnumEmailLogDetailRunType
            Dim lstEmailReceivers As New List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)

            ' The run type decides whether RefID is read as a report ID or as a form ID.
            enmRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLine.TypeID, typConnection)

            Select Case enmRunType
                Case EnumEmailLogDetailRunType.DATAWIZARDREPORT
                    Dim typReport As cls_MELNEREX_Report

                    typReport = clsMELNEREX_Report.GetMELNEREXReport(lngReferenceID, typConnection)

                    ' A report ID of 0 is taken as not found; leaving here skips the save, so
                    ' nothing is written and False is returned.
                    If typReport.ID = 0 Then
                        Exit Try
                    End If

                    ' Recipients, the send-as-one flag and the frequency text all come from the
                    ' task schedule, so a missing schedule or one with ID 0 stops the run before
                    ' the template is read.
                    If typReport._TaskSchedule Is Nothing OrElse typReport._TaskSchedule.ID = 0 Then
                        Exit Try
                    End If

                    ' The template is looked up by export type plus report ID and validated before
                    ' any recipients are read.
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.DATAWIZARDREPORT, typReport.ID, typConnection, False)
                    clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection)

                    lstEmailReceivers = clsEmail_DataWizard.GetMELNEREXReport_ReceiverEmail(typReport, typConnection)
                    ' GetEmailLogLines fills typEmailLogLine and returns it inside a list; an
                    ' empty receiver list gives an empty list here.
                    lstEmailLogLines = clsEmail_DataWizard.GetEmailLogLines(typReport, lstEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

                Case EnumEmailLogDetailRunType.DATAWIZARDFORM
                    Dim typForm As cls_MELNEREX_Form
                    Dim clsForm As clsMELNEREX_Form

                    clsForm = New clsMELNEREX_Form(typConnection)
                    ' Forms are loaded through an instance of clsMELNEREX_Form bound to the
                    ' connection, while reports use a Shared lookup.
                    typForm = clsForm.GetMELNEREX_Form(lngReferenceID)

                    If typForm.ID = 0 Then
                        Exit Try
                    End If

                    If typForm._TaskSchedule Is Nothing OrElse typForm._TaskSchedule.ID = 0 Then
                        Exit Try
                    End If

                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.DATAWIZARDFORM, typForm.ID, typConnection, False)
                    clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection)

                    lstEmailReceivers = clsEmail_DataWizard.GetMELNEREXForm_ReceiverEmail(typForm, typConnection)
                    lstEmailLogLines = clsEmail_DataWizard.GetEmailLogLines(typForm, lstEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)

                ' An unrecognised run type only writes a debug line; lstEmailLogLines stays empty
                ' and is still passed to the save below.
                Case Else
                    clsCommonFunctions.DebugWriteline("Enum unknown")
            End Select

            ' The method's result is whatever the save reports for this list.
            blnSuccess = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)

            lstEmailReceivers.Clear()
            lstEmailLogLines.Clear()

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return blnSuccess

    End Function

    Public Shared Function GetMELNEREXReport_ReceiverEmail(ByVal typReport As cls_MELNEREX_Report, ByVal typConnection As IConnectionVars) As List(Of cls_Email)

        Dim lstEmailReceivers As New List(Of cls_Email)
        Dim typEmailReceiver As cls_Email
        Dim strEmailAddresses As String

        Try
            strEmailAddresses = typReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_EMAIL_RECIPIENTS")

            ' Empty pieces are dropped but pieces are not trimmed. For example, "a@x, ,b@y" splits
            ' into "a@x", " " and "b@y", so the space-only entry survives here and is only skipped
            ' later by the Trim check in GetEmailLogLines.
            For Each strAddress In strEmailAddresses.Split(",").ToList.Where(Function(x) x.Length > 0).ToList
                typEmailReceiver = New cls_Email
                typEmailReceiver.EmailAddress = strAddress
                typEmailReceiver.ReferenceType = ReferenceType.None
                typEmailReceiver.ReferenceID = 0
                lstEmailReceivers.Add(typEmailReceiver)
            Next

        Catch ex As Exception
            ' A Nothing config value makes Split throw, which is reported here and returns the
            ' empty list.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstEmailReceivers

    End Function

    ''' <summary>
    ''' Builds receivers the same way as the report version, but from the
    ''' DATAWIZARDFORM_EMAIL_RECIPIENTS value of the form's schedule.
    ''' </summary>
    Public Shared Function GetMELNEREXForm_ReceiverEmail(ByVal typForm As cls_MELNEREX_Form, ByVal typConnection As IConnectionVars) As List(Of cls_Email)

        Dim lstEmailReceivers As New List(Of cls_Email)
        Dim typEmailReceiver As cls_Email
        Dim strEmailAddresses As String

        Try
            strEmailAddresses = typForm._TaskSchedule.GetConfigValue("DATAWIZARDFORM_EMAIL_RECIPIENTS")

            For Each strAddress In strEmailAddresses.Split(",").ToList.Where(Function(x) x.Length > 0).ToList
                typEmailReceiver = New cls_Email
                typEmailReceiver.EmailAddress = strAddress
                typEmailReceiver.ReferenceType = ReferenceType.None
                typEmailReceiver.ReferenceID = 0
                lstEmailReceivers.Add(typEmailReceiver)
                ' In testing mode the loop stops after the first non-empty entry, so at most one
                ' receiver is returned.
                If (clsTestingMode.TestingMode) Then
                    Exit For
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstEmailReceivers

    End Function
    ''' <summary>
    ''' Fills the caller's typEmailLogLine from the template and report, then attaches one address
    ''' per receiver. The returned list holds that single line, or is empty when there are no
    ''' receivers or an exception occurs before the line is added.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typReport As cls_MELNEREX_Report, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstEmailLogLines As New List(Of cls_EmailLogLines)

        Try
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If

            ' The placeholder keys are replaced in the subject, body and filename with the
            ' report's name, description and a short description of the schedule frequency.
            Dim htbKeyValues As New Hashtable

            Dim blnSendAsOneEmail As Boolean = False

            Dim strTemp As String

            strTemp = typReport._TaskSchedule.GetConfigValue("SEND_AS_ONE_EMAIL")
            ' Only the exact string "YES" turns grouping on; "yes", "Y" or an empty value all give
            ' False, which is stored on the line as a yes/no value.
            blnSendAsOneEmail = (strTemp = "YES")

            htbKeyValues.Clear()
            htbKeyValues.Add("<<MELNEREX_NAME>>", typReport.Name)
            htbKeyValues.Add("<<MELNEREX_DESC>>", typReport.Description)

            Dim strFrequency As String = ""

            strFrequency = clsTaskSchedule.DescribePrecis(typReport._TaskSchedule, typConnection)
            htbKeyValues.Add("<<SCHEDULE_FREQ_DESC>>", strFrequency)

            ' A missing template is replaced by a new default instance before its fields are
            ' copied.
            If typEmailTemplate Is Nothing Then
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If

            'set email template details
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typReport.Name
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject

                ' An empty template subject falls back to the report name before placeholders are
                ' replaced.
                If .Subject = "" Then
                    .Subject = typReport.Name
                End If

                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htbKeyValues, typConnection)
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htbKeyValues, True, typConnection)

                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.readytosend, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.readytosend, typConnection)

                ' When the template has no filename, the report's export filename is written onto
                ' the template object itself. After replacement it goes into TextField3, which
                ' GetMailAttachment later reads as the attachment filename.
                If typEmailTemplate.Filename = "" Then
                    typEmailTemplate.Filename = typReport.ExportFileNameWithReplacements
                End If
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htbKeyValues, typConnection)
                .SendAsOneEmail = clsCommonFunctions.BooleanToYesNo(blnSendAsOneEmail, typConnection)
            End With

            ' The line is added to the result before the receiver loop adds its addresses.
            lstEmailLogLines.Add(typEmailLogLine)

            '6. for each email receiver, add new address to logline
            For Each typEmail As cls_Email In typEmailReceivers
                ' Blank or whitespace-only addresses raise message EmailTemplate_39 with the
                ' report ID and are skipped. All other addresses are added with the ready-to-send
                ' detail status.
                If typEmail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typReport.ID, {typEmail.EmailAddress})
                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.readytosend))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstEmailLogLines

    End Function
    ''' <summary>
    ''' Form counterpart of the overload above. SEND_AS_ONE_EMAIL is not read and SendAsOneEmail is
    ''' not set, an empty subject is not replaced by the form name, and an empty template filename
    ''' goes into TextField3 as it stands.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typForm As cls_MELNEREX_Form, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstEmailLogLines As New List(Of cls_EmailLogLines)

        Try
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If

            Dim htbKeyValues As New Hashtable

            htbKeyValues.Clear()
            htbKeyValues.Add("<<MELNEREX_NAME>>", typForm.Name)
            htbKeyValues.Add("<<MELNEREX_DESC>>", typForm.Description)

            Dim strFrequency As String = ""

            strFrequency = clsTaskSchedule.DescribePrecis(typForm._TaskSchedule, typConnection)
            htbKeyValues.Add("<<SCHEDULE_FREQ_DESC>>", strFrequency)

            If typEmailTemplate Is Nothing Then
                typEmailTemplate = New cls_EmailDocumentTemplate
            End If


            'set email template details
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typForm.Name
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject

                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htbKeyValues, typConnection)
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htbKeyValues, True, typConnection)

                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.readytosend, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.readytosend, typConnection)

                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htbKeyValues, typConnection)
            End With

            lstEmailLogLines.Add(typEmailLogLine)

            '6. for each email receiver, add new address to logline
            For Each typEmail As cls_Email In typEmailReceivers
                ' Blank addresses raise message EmailTemplate_39 with the form ID and are skipped.
                If typEmail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typForm.ID, {typEmail.EmailAddress})
                Else
                    typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.readytosend))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstEmailLogLines

    End Function
    ''' <summary>
    ''' Function that gets the report to be sent as attachment.
    ''' Possible outcome: a pdf or excel file
    ''' </summary>
    ''' <param name="typEmailLogLines"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Attachment)

        ' Returns at most one attachment. The list is empty when the run type is unknown, the
        ' report or form is not found, the export build returns False or an exception is reported.
        Dim lstAttachments As New List(Of Attachment)

        Try
            Dim lngReferenceID As Long = typEmailLogLines.RefID
            Dim blnSuccess As Boolean = True
            ' The export is written into this in-memory stream, and the Attachment reads from it.
            Dim msAttachment As New MemoryStream
            Dim strFilename As String = ""
            Dim strContentType As String = ""
            Dim enmRunType As EnumEmailLogDetailRunType

            enmRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)

            Select Case enmRunType
                Case EnumEmailLogDetailRunType.DATAWIZARDREPORT
                    Dim typReport As cls_MELNEREX_Report

                    typReport = clsMELNEREX_Report.GetMELNEREXReport(lngReferenceID, typConnection)

                    If typReport.ID = 0 Then
                        Exit Try
                    End If
                    Dim typFiletype As eEmailAttachFileType
                    ' NumField1 on the log line carries the attachment file type, and TextField3
                    ' carries the filename set when the line was created.
                    typFiletype = CType(typEmailLogLines.NumField1, eEmailAttachFileType)
                    strFilename = typEmailLogLines.TextField3
                    Using objMelnerexCommon As New clsMELNEREX_Common(typConnection)

                        ' Exit Try from inside Using still disposes objMelnerexCommon before leaving.
                        If objMelnerexCommon.BuildExportDocument(typReport, typFiletype, msAttachment, strFilename, strContentType) = False Then
                            Exit Try
                        End If

                    End Using
                Case EnumEmailLogDetailRunType.DATAWIZARDFORM
                    Dim typForm As cls_MELNEREX_Form
                    Dim clsForm As clsMELNEREX_Form

                    clsForm = New clsMELNEREX_Form(typConnection)
                    typForm = clsForm.GetMELNEREX_Form(lngReferenceID)

                    If typForm.ID = 0 Then
                        Exit Try
                    End If

                    Dim typFiletype As eEmailAttachFileType
                    typFiletype = CType(typEmailLogLines.NumField1, eEmailAttachFileType)
                    strFilename = typEmailLogLines.TextField3
                    Using objMelnerexCommon As New clsMELNEREX_Common(typConnection)

                        If objMelnerexCommon.BuildExportDocument(typForm, typFiletype, msAttachment, strFilename, strContentType) = False Then
                            Exit Try
                        End If

                    End Using
                Case Else
                    ' Only this branch clears blnSuccess; the other failure paths leave through
                    ' Exit Try and skip the attachment code as well.
                    blnSuccess = False
            End Select

            If blnSuccess Then
                ' The content type string and strFilename that were passed to BuildExportDocument
                ' form the MIME header, with the filename as its Name.
                Dim contentType As New System.Net.Mime.ContentType(strContentType)
                contentType.Name = strFilename
                ' Rewinds the stream so the attachment is read from the first byte rather than
                ' from where the export stopped writing.
                msAttachment.Position = 0

                Dim attachmentDocument As New Attachment(msAttachment, contentType)
                lstAttachments.Add(attachmentDocument)
            End If

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return lstAttachments

    End Function

End Class
