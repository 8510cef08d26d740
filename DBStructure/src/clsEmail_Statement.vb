' Queues an account-statement email for one debtor and later supplies its PDF attachment.
' CreateEmail loads the debtor, the email log header and the debtor's template, then checks the
' template, the receivers and the GL period in turn. It passes them to GetEmailLogLines, which
' fills the caller's log line in place, adds each non-blank receiver address and returns that line
' in a one-item list for saving. GetFilename builds the attachment name kept in TextField3, and
' GetMailAttachment later reads TextField3, RefID and NumField1 back, so CreateEmail must have
' saved them first. Failures go to the connection's error handler and give False, an empty string
' or an empty list instead of an exception.
Imports System.Text
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmail_Statement
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when every check passes and the save returns True. typEmailLogLine must
    ''' already carry RefID (passed as the debtor ID), HeaderID and NumField1 (passed as the GL
    ''' calendar ID). Each failed check logs through chlHandler and leaves False, except template
    ''' validation, which is left to ValidateEmailTemplate to report.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim EmailLogLine As New List(Of LANTAVIA.Entities.cls_EmailLogLines)
            Dim debtor As LANTAVIA.Entities.cls_Debtor
            Dim ReceiverEmail As List(Of LANTAVIA.Entities.cls_Email)
            Dim EmailTemplate As New LANTAVIA.Entities.cls_EmailDocumentTemplate
            Dim sPeriod As String = ""

            debtor = clsDebtor.GetDebtor(typEmailLogLine.RefID, typConnection, True, False)
            Dim emailHeader As LANTAVIA.Entities.cls_EmailLogHeader = clsEmailLogHeader.GetEmailLogHeader(typEmailLogLine.HeaderID, typConnection)

            ' The template is chosen by the debtor's ID under the debtor email type; if it is
            ' invalid, the method stops here and returns False.
            EmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.tblDebtor, debtor.ID, typConnection, False, 0L)
            If (Not (clsEmailTemplate.ValidateEmailTemplate(EmailTemplate, typConnection))) Then Exit Try

            ' A non-empty header message replaces the template's HTML body entirely. CR-LF pairs
            ' become <BR> so line breaks survive in HTML: "Dear client" & vbCrLf & "See attached"
            ' becomes "Dear client<BR>See attached". A lone LF is not converted.
            If (emailHeader.EmailMessage <> "") Then
                EmailTemplate._TemplateContent_HTML = New StringBuilder()
                EmailTemplate._TemplateContent_HTML.Append(emailHeader.EmailMessage.Replace(vbCrLf, "<BR>"))
            End If
            ' Receivers come from the debtor together with the template's TemplateForID and
            ' ReceiverEmailTypeID. With none, nothing is queued and the EmailTemplate_21 message
            ' names the debtor number.
            ReceiverEmail = clsEmail_Common.GetDebtor_ReceiverEmail(debtor.ID, EmailTemplate.TemplateForID, EmailTemplate.ReceiverEmailTypeID, typConnection)
            If ReceiverEmail.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", debtor.DebtorNo)), MsgBoxStyle.Critical)
                Exit Try
            End If

            ' The calendar record's GLPeriod text feeds the subject, the file name and TextField1.
            ' An empty period stops the method with the EmailTemplate_22 message.
            sPeriod = clsGL_Calendar.GetFMS_GL_Calendar(CLng(typEmailLogLine.NumField1), typConnection).GLPeriod
            If sPeriod = "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_22", CStr(typEmailLogLine.NumField1))), MsgBoxStyle.Critical)
                Exit Try
            End If

            blnReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(debtor, ReceiverEmail, EmailTemplate, typEmailLogLine, sPeriod, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Changes the caller's typEmailLogLine instead of making a new one, so the object CreateEmail
    ''' received ends up holding the composed email. Returns a list holding that one line, or an
    ''' empty list when there are no receivers or an exception occurs before the Add.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typDebtor As LANTAVIA.Entities.cls_Debtor, typEmailReceivers As List(Of LANTAVIA.Entities.cls_Email), typEmailTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate, typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines, sGLPeriod As String,
                                           typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_EmailLogLines)
        Dim EmailLogLines As New List(Of LANTAVIA.Entities.cls_EmailLogLines)
        Try

            If (typEmailReceivers.Count < 1) Then Exit Try


            Dim sFilename As String = ""
            ' GetFilename returns "" after logging when the template has no file name, and the
            ' line is still built with an empty TextField3.
            sFilename = GetFilename(sGLPeriod, typDebtor, typEmailTemplate, typConnection)

            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typDebtor.DebtorNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.TextField1 = sGLPeriod
            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' Tokens match case-sensitively (Binary), so "<<statementmonth>>" stays as typed.
            ' Example: "Statement <<STATEMENTMONTH>> for <<CUSTOMERNO>>" with period "P03" and
            ' debtor "D100" becomes "Statement P03 for D100".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<STATEMENTMONTH>>", sGLPeriod, , , CompareMethod.Binary)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNO>>", typDebtor.DebtorNo, , , CompareMethod.Binary)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNAME>>", typDebtor.DebtorName, , , CompareMethod.Binary)
            ' Both the line status and the group status start as the ID of the NEW status.
            typEmailLogLine.StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.NEW_val, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
            typEmailLogLine.GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.NEW_val, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
            typEmailLogLine.TextField3 = sFilename
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            ' The line is in the list before addresses are added; AddNewAddress works on the same
            ' object, so the addresses appear in the returned line.
            EmailLogLines.Add(typEmailLogLine)

            ' Blank or whitespace-only addresses are logged with EmailTemplate_20 and skipped. If
            ' every address is blank, the line is still returned with no addresses. Each other
            ' address gets the NEW detail status, read as NumField1 from the EMAILLOGDETAIL_STATUS
            ' parameters.
            For Each Receiver As LANTAVIA.Entities.cls_Email In typEmailReceivers
                If (Receiver.EmailAddress.Trim = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_20", typDebtor.DebtorNo, Receiver.EmailAddress)), MsgBoxStyle.Critical)
                Else
                    typEmailLogLine.AddNewAddress(Receiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.NEW_val, LANTAVIA.Enums.ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return EmailLogLines
    End Function

    ''' <summary>
    ''' Expands the same three tokens as the subject, case-sensitively, then always appends ".pdf".
    ''' Example: "Stmt_&lt;&lt;CUSTOMERNO&gt;&gt;_&lt;&lt;STATEMENTMONTH&gt;&gt;" with debtor "D100"
    ''' and period "P03" gives "Stmt_D100_P03.pdf". A blank template name is logged with the
    ''' template's name and gives "".
    ''' </summary>
    Public Shared Function GetFilename(sGLPeriod As String, typDebtor As LANTAVIA.Entities.cls_Debtor, typEmailTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate, typConnection As IConnectionVars) As String
        Dim sReturn As String = ""
        Try
            Dim sFilename As String = typEmailTemplate.Filename.Trim

            If (sFilename = "") Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Exit Try
            End If

            sFilename = Replace(sFilename, "<<STATEMENTMONTH>>", sGLPeriod, , , CompareMethod.Binary)
            sFilename = Replace(sFilename, "<<CUSTOMERNO>>", typDebtor.DebtorNo, , , CompareMethod.Binary)
            sFilename = Replace(sFilename, "<<CUSTOMERNAME>>", typDebtor.DebtorName, , , CompareMethod.Binary)
            sFilename &= ".pdf"
            sReturn = sFilename
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Renders the statement PDF in memory for the RefID debtor and the NumField1 calendar period
    ''' and names it from TextField3. An empty stream gives an empty list.
    ''' </summary>
    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As LANTAVIA.Entities.cls_EmailLogLines, typConnection As IConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim lstAttach As New List(Of System.Net.Mail.Attachment)
        Try
            Dim sAccountStatement_Filename As String = typEmailLogLines.TextField3
            Dim ms As IO.MemoryStream = clsDebtorAccountPrint.GetDebtorAccountPDFStream(typEmailLogLines.RefID, CLng(typEmailLogLines.NumField1), typConnection, True)
            If (ms.Length > 0) Then
                ' Attachment reads from the stream's current position, and after rendering that
                ' position may be at the end. Rewinding makes the whole PDF get sent. The stream
                ' then belongs to the Attachment and is disposed with it.
                ms.Position = 0
                lstAttach.Add(New System.Net.Mail.Attachment(ms, sAccountStatement_Filename, "application/pdf"))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstAttach
    End Function

#Region "Dispose Objects..."
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' The flag is set on every call, so later calls skip the block. The class has no other
        ' fields, so disposal releases nothing.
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
