' Queues an email about a rejected customer order to the debtor's recipients. CreateEmail loads
' the debtor from the log line's RefID, fetches and validates the RejectOrderAdminHead template,
' and gets the debtor's receiver addresses. It then lets GetEmailLogLines fill the log line before
' saving it. No attachment is built here, and the subject uses text fields that must already be
' set on the incoming log line.
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports Parameters

Public Class clsEmail_RejectedCustomerOrder
    Implements System.IDisposable

    ''' <summary>
    ''' Returns True only when the save succeeds. A rejected template or an empty address list ends
    ''' quietly with False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim bIsCreated As Boolean = False
        Try
            Dim ltEmailLogLine As New List(Of cls_EmailLogLines)
            Dim ltEmail As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typDebtor As cls_Debtor

            typDebtor = clsDebtor.GetDebtor(typEmailLogLine.RefID, typConnection, True, False)
            ' The template lookup is keyed by the log line's own ID, while the debtor came from
            ' RefID.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.RejectOrderAdminHead, typEmailLogLine.ID, typConnection, False, 0)

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Try
            End If

            ltEmail = clsEmail_Common.GetDebtor_ReceiverEmail(typDebtor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
            If ltEmail.Count < 1 Then
                Exit Try
            End If

            ltEmailLogLine = GetEmailLogLines(typDebtor, ltEmail, typEmailTemplate, typEmailLogLine, typConnection)
            bIsCreated = clsEmailLogLines.SaveOrUpdateEmailLogLines(ltEmailLogLine, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsCreated
    End Function

    ''' <summary>
    ''' Sets the mail fields on the caller's log line, adds it as the list's single entry, and
    ''' attaches each non-blank address. No recipients, or an exception before the Add, gives an
    ''' empty list.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typDebtor As cls_Debtor,
                                             ByVal typEmailReceivers As List(Of cls_Email),
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines,
                                             ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim ltEmailLogLine As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' The placeholders take values already on the line: TextField1 for
                ' <<ORDERREFERENCE>>, TextField2 for <<CUSTOMERREFERENCE>>, and TextField3 for
                ' <<FILENAME>>. CompareMethod.Text makes matching case-insensitive, so
                ' "<<orderreference>>" is replaced too. A start of 1 and a count of -1 replace
                ' every occurrence.
                .Subject = Replace(.Subject, "<<ORDERREFERENCE>>", .TextField1, 1, -1, CompareMethod.Text)
                .Subject = Replace(.Subject, "<<CUSTOMERREFERENCE>>", .TextField2, 1, -1, CompareMethod.Text)
                .Subject = Replace(.Subject, "<<FILENAME>>", .TextField3, 1, -1, CompareMethod.Text)
                ' The line status and the group status both start as Ready.
                .StatusID = CLng(clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                .GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

                ' The list holds this same object, so the addresses added in the loop are saved
                ' with it.
                ltEmailLogLine.Add(typEmailLogLine)
                ' loop thru all the emails
                For Each mail As LANTAVIA.Entities.cls_Email In typEmailReceivers
                    ' Blank addresses are skipped without a message. The others get the Ready
                    ' detail status from NumField1 of the EMAILLOGDETAIL_STATUS parameter.
                    If mail.EmailAddress.Trim <> "" Then
                        .AddNewAddress(mail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, LANTAVIA.Enums.ReturnTypes.NumField1, False))
                    End If
                Next
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ltEmailLogLine
    End Function


#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' There is nothing to release, so only the flag changes, and repeated calls are harmless.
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
