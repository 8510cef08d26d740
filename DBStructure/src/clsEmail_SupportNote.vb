' Builds the email log line for a support note. The email type comes from the log line's NumField1
' and can be Issue, Quote or Credit Logged; each maps to its own template. CreateEmail loads the
' note by RefID, picks and validates the template and fetches receivers, then passes them to
' GetEmailLogLines and saves the result. GetMergedFilename fills the issue number and the debtor's
' code and name into the template file name for TextField3. Those same debtor details fill the
' subject.
Imports System.Collections.Generic
Imports System.Net.Mail
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Winsock

Public Class clsEmail_SupportNote
    Implements IDisposable

    ''' <summary>
    ''' Completes the given log line in place and returns it as a one-item list. Returns an empty
    ''' list when there are no receivers or on error.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typSupportNote As cls_Support_Notes, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailResult As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then GoTo HereExit

            Dim sFilename As String = ""
            Dim sDebtorCode As String = ""
            Dim sDebtorName As String = ""
            Dim typDebtor As New clsDebtor


            sFilename = GetMergedFilename(typSupportNote, typEmailTemplate, typConnection)
            ' The debtor code and name are passed to GetDetails by DebtorID and then used as
            ' replacement text. Values that come back empty replace their placeholders with empty
            ' text. GetMergedFilename performs the same lookup again.
            typDebtor.GetDetails(typSupportNote.DebtorID, sDebtorCode, sDebtorName, "", "", AdvancedTextBox.eSearchField.DebtorID, typConnection.chlHandler)

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                ' A body already set on the incoming line is kept; the template body is used only
                ' when it is blank.
                If .Emailbody.Trim = "" Then .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typSupportNote.TxnNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' CompareMethod.Text makes the match case-insensitive, so "<<IssueNo>>" is
                ' replaced too. Example: "Issue <<issueno>>" with TxnNo "S55" becomes "Issue S55".
                .Subject = Replace(.Subject, "<<ISSUENO>>", typSupportNote.TxnNo, , , CompareMethod.Text)
                .Subject = Replace(.Subject, "<<CUSTOMERCODE>>", sDebtorCode, , , CompareMethod.Text)
                .Subject = Replace(.Subject, "<<CUSTOMERNAME>>", sDebtorName, , , CompareMethod.Text)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PendingSend, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PendingSend, typConnection, ReturnTypes.ID)

                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            typEmailResult.Add(typEmailLogLine)

            For Each typMail In typEmailReceivers
                ' A blank address is reported through the message handler (EmailTemplate_39, with
                ' the note ID) and skipped. The loop continues with the other receivers.
                If typMail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.MLMsg_Handler("EmailTemplate_39", typSupportNote.ID, New String() {typMail.EmailAddress})
                Else
                    typEmailLogLine.AddNewAddress(typMail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.PendingSend, ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
HereExit:
        Return typEmailResult
    End Function

    ''' <summary>
    ''' Returns True only when the completed line is saved. An unknown email type, a template that
    ''' fails validation, or an exception all return False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typSupportNote As cls_Support_Notes = clsSupport_Notes.GetSupport_Notes(typEmailLogLine.RefID, typConnection)
            GC.Collect()
            GC.Collect()
            ' NumField1 on the log line selects which support-note email is being sent.
            Dim emailLogLineExportTypeID As EnumSupportNoteEmailType = CType(typEmailLogLine.NumField1, EnumSupportNoteEmailType)
            Select Case emailLogLineExportTypeID
                Case EnumSupportNoteEmailType.Issue
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Support_Issue, typSupportNote.ID, typConnection, False, 0)
                Case EnumSupportNoteEmailType.Quote
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Support_Quote, typSupportNote.ID, typConnection, False, 0)
                Case EnumSupportNoteEmailType.CreditLogged
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Support_Credit_Logged, typSupportNote.ID, typConnection, False, 0)
                ' Any other value, including zero, is reported by its enum text and ends the
                ' method without saving.
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "System Support Notes email type [" & emailLogLineExportTypeID.ToString & "] is not supported.", MsgBoxStyle.Critical)
                    GoTo HereExit
            End Select

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Email template for EnumSupportNoteEmailType of ." & CType(emailLogLineExportTypeID, Integer) & " not found.", MsgBoxStyle.Critical)
                GoTo HereExit
            End If

            Dim numField2 = typEmailLogLine.NumField2
            ' The receiver lookup takes the whole log line as well as the note, so receivers can
            ' depend on fields set on that line.
            Dim typEmailReceivers As List(Of cls_Email) = clsEmail_Common.GetSupportNote_ReceiverEmail(typSupportNote, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, typEmailLogLine)

            typEmailLogLines = GetEmailLogLines(typSupportNote, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            bResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

            typSupportNote = Nothing
            typEmailReceivers.Clear() : typEmailReceivers = Nothing
            typEmailTemplate = Nothing
            typEmailLogLines.Clear()
            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
HereExit:
        Return bResult
    End Function
    ''' <summary>
    ''' Replaces the issue number and the debtor code and name case-insensitively, then appends
    ''' ".pdf". Example: "Issue &lt;&lt;ISSUENO&gt;&gt; - &lt;&lt;CUSTOMERCODE&gt;&gt;" with S55 and
    ''' D01 gives "Issue S55 - D01.pdf". On error it returns an empty string.
    ''' </summary>
    Public Shared Function GetMergedFilename(ByVal typSupportNote As cls_Support_Notes, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars) As String
        Dim sResult As String = ""
        Try
            Dim sFilename As String = typEmailTemplate.Filename
            Dim sDebtorCode As String = ""
            Dim sDebtorName As String = ""

            Dim typDebtor As New clsDebtor
            typDebtor.GetDetails(typSupportNote.DebtorID, sDebtorCode, sDebtorName, "", "", AdvancedTextBox.eSearchField.DebtorID, typConnection.chlHandler)

            sResult = Replace(Replace(Replace(sFilename, "<<ISSUENO>>", typSupportNote.TxnNo, , , CompareMethod.Text), "<<CUSTOMERCODE>>", sDebtorCode, , , CompareMethod.Text), "<<CUSTOMERNAME>>", sDebtorName, , , CompareMethod.Text) & ".pdf"

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function


#Region "IDisposable Support"
    ''' <summary>
    ''' Dispose has no resources to release; this flag only records that it ran.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me.disposedValue = False Then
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
