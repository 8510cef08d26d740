' Builds the email log line for a subcontractor payment. It covers the template, the creditor's
' receivers, the subject and file-name substitution, and the PDF attachment. CreateEmail loads the
' payment header by the line's RefID, validates the Subcontractor_Payment template and resolves
' the creditor through the subcontractor. It then fetches the creditor's receivers and passes
' everything to GetEmailLogLines before saving. GetFilename is shared by both steps: it produces
' the name stored in TextField3. GetMailAttachment later prints the payment to that file and
' attaches it.
Imports System.Collections.Generic
Imports System.Net.Mail
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Winsock

Public Class clsEmail_SubcontractorPayment
    Implements IDisposable

    ''' <summary>
    ''' Completes the given log line in place and returns it as a one-item list. Returns an empty
    ''' list when there are no receivers or on error.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typSubcontractorPayment As cls_SubcontractorPaymentHeader, ByVal typCreditor As cls_Creditor, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailResult As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then GoTo HereExit

            Dim sFilename As String = ""
            sFilename = GetFilename(typSubcontractorPayment, typCreditor, typEmailTemplate, typConnection)


            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                ' The body is copied from the template without placeholder replacement; only the
                ' subject and file name are merged here.
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typSubcontractorPayment.PaymentNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' Replace uses a case-sensitive compare by default, so only the exact
                ' "<<PAYMENTNO>>" and "<<CREDITORCODE>>" match. Example: "Payment <<PAYMENTNO>>"
                ' with PaymentNo "P100" becomes "Payment P100".
                .Subject = Replace(.Subject, "<<PAYMENTNO>>", typSubcontractorPayment.PaymentNo)
                .Subject = Replace(.Subject, "<<CREDITORCODE>>", typCreditor.Code)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PendingSend, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PendingSend, typConnection, ReturnTypes.ID)

                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            typEmailResult.Add(typEmailLogLine)

            For Each typMail In typEmailReceivers
                ' A blank address is reported as an error (EmailTemplate_36, with the payment ID)
                ' but does not stop the loop. The remaining receivers are still added.
                If typMail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_36", New String() {typSubcontractorPayment.ID, typMail.EmailAddress})), MsgBoxStyle.Critical)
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
    ''' Returns True only when the completed line is saved. An invalid template, a creditor with no
    ''' receiver addresses, or an exception all return False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typSubcontractorPayment As cls_SubcontractorPaymentHeader = clsSubcontractorPaymentHeader.GetSubcontractorPaymentHeader(typEmailLogLine.RefID, typConnection)
            GC.Collect()
            GC.Collect()
            ' The template is looked up by the loaded header's ID rather than by the raw RefID.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Subcontractor_Payment, typSubcontractorPayment.ID, typConnection, False, 0)
            GC.Collect()
            GC.Collect()
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

            Dim typCreditor As cls_Creditor = clsSubcontractor.GetCreditor(typSubcontractorPayment.SubcontractorID, typConnection, True)
            Dim typEmailReceivers As List(Of cls_Email) = clsEmail_Common.GetCreditor_ReceiverEmail(typCreditor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
            ' No receivers for the creditor is reported with the creditor code (EmailTemplate_34),
            ' and the method returns False without saving.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_34", New String() {typCreditor.Code})), MsgBoxStyle.Critical)
                GoTo HereExit
            End If

            typEmailLogLines = GetEmailLogLines(typSubcontractorPayment, typCreditor, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            bResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

            ' Local references are cleared and the lists emptied after the save; the result is
            ' already held in bResult.
            typSubcontractorPayment = Nothing
            typCreditor = Nothing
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
    ''' Replaces both placeholders case-sensitively and appends ".pdf" without checking for an
    ''' existing extension. Example: "Pay_&lt;&lt;PAYMENTNO&gt;&gt;_&lt;&lt;CREDITORCODE&gt;&gt;"
    ''' with P100 and C7 gives "Pay_P100_C7.pdf". On error it returns an empty string.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typSubcontractorPayment As cls_SubcontractorPaymentHeader, ByVal typCreditor As cls_Creditor, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars) As String
        Dim sResult As String = ""
        Try
            sResult = Replace(Replace(typEmailTemplate.Filename, "<<PAYMENTNO>>", typSubcontractorPayment.PaymentNo), "<<CREDITORCODE>>", typCreditor.Code) & ".pdf"


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function
    ''' <summary>
    ''' The output folder and TextField3 are joined by plain concatenation, so sOutputFolder must
    ''' end with a path separator. An attachment is added only when PrintPaymentToPDF reports
    ''' success, and it is built from the file at that path.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim typMailAttachments As New List(Of System.Net.Mail.Attachment)
        Try


            With typEmailLogLines

                If clsSubcontractorPayment.PrintPaymentToPDF(.RefID, sOutputFolder & .TextField3, typConnection) Then typMailAttachments.Add(New System.Net.Mail.Attachment(sOutputFolder & .TextField3))
            End With

            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMailAttachments
    End Function


#Region "IDisposable Support"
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
