' Queues a remittance-advice email for a creditor payment and later supplies its PDF attachment.
' CreateEmail loads the payment header and then its creditor, gets and validates the
' CreditorPayments template, and gathers the receiver addresses. GetEmailLogLines then fills the
' passed log line from the template and payment, and CreateEmail saves it. GetFileName derives the
' attachment name stored in TextField3; at send time the attachment methods read it back, with
' RefID, to build the PDF either as a file in a folder or as an in-memory stream. Errors are
' reported through the connection's handler and not rethrown, so callers see only False or an
' empty list.
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmail_RemittanceAdvice
    Implements IDisposable

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Returns True only when the log lines are saved; an invalid template, no receivers or any
    ''' exception leaves it False. The caller's typEmailLogLine is filled in place, and its RefID
    ''' must be a creditor payment header ID.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim logCreateEmail As Boolean = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typCreditorPayment As cls_FMS_CreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(typEmailLogLine.RefID, typConnection)
            ' The creditor comes from the payment's CreditorID, so this lookup depends on the
            ' header load above.
            Dim typCreditor As cls_Creditor = clsCreditor.GetCreditor(typCreditorPayment.CreditorID, typConnection, True)

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(enumEmailAndExportType.CreditorPayments, typCreditorPayment.ID, typConnection, False, 0)

            ' Exit Try jumps to the Return with False still set; ValidateEmailTemplate is relied
            ' on to report its own problems.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try
            'GET RECEIVER EMAIL ADDRESSES
            typEmailReceivers = clsEmail_Common.GetCreditor_ReceiverEmail(typCreditor.ID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
            ' With no receivers the creditor code is reported and nothing is saved.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_29", {typCreditor.Code})), MsgBoxStyle.Critical)
                Exit Try
            End If

            'GET EMAIL LOG LINES STRUCTURE
            typEmailLogLines = GetEmailLogLines(typCreditor, typCreditorPayment, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            logCreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)
        Catch ex As Exception
            ' Exceptions are reported and swallowed, so the result stays False unless the save
            ' already succeeded.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return logCreateEmail
    End Function

    ''' <summary>
    ''' Fills typEmailLogLine from the template and payment and returns a one-element list holding
    ''' that same object. Each receiver becomes an address on that single line, not a separate log
    ''' line. If an exception occurs part way, the list may be empty or hold a partly filled line.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typCreditor As cls_Creditor, typPayment As cls_FMS_CreditorPaymentsHeader, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try
            Dim strFileNAme As String = ""
            strFileNAme = GetFileName(typCreditor, typPayment, typEmailTemplate, typConnection)
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typPayment.PaymentNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.TextField1 = typCreditor.Code
            ' The subject token is replaced with the payment number, e.g. "Remittance
            ' <<PAYMENTNO>>" with PaymentNo "P100" gives "Remittance P100".
            typEmailLogLine.Subject = Replace(typEmailTemplate.Subject, "<<PAYMENTNO>>", typPayment.PaymentNo)
            strFileNAme = Replace(strFileNAme, "<<PAYMENTNO>>", typPayment.PaymentNo)
            ' Line and group status both start at the ready-to-be-sent status ID.
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Readytobesent, typConnection, ReturnTypes.ID)
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Readytobesent, typConnection, ReturnTypes.ID)
            ' TextField3 carries the attachment name that GetMailAttachment and
            ' GetMailAttachment_OLD read back when sending.
            typEmailLogLine.TextField3 = strFileNAme
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            typEmailLogLines.Add(typEmailLogLine)
            For Each typEmailReceiver As cls_Email In typEmailReceivers
                ' A blank address is reported with the creditor code and skipped, and the loop
                ' goes on with the remaining receivers.
                If typEmailReceiver.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_20", {typCreditor.Code, typEmailReceiver.EmailAddress})), MsgBoxStyle.Critical)
                Else
                    ' Each address gets the NumField1 value of the EMAILLOGDETAIL_STATUS parameter
                    ' for ready-to-be-sent, not the status ID used above.
                    typEmailLogLine.AddNewAddress(typEmailReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Readytobesent, ReturnTypes.NumField1, False))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogLines
    End Function

    ''' <summary>
    ''' Returns "" when the template has no filename. Otherwise it replaces the token and appends
    ''' ".pdf", e.g. "Remit_&lt;&lt;PAYMENTNO&gt;&gt;" with "P100" gives "Remit_P100.pdf".
    ''' </summary>
    Private Shared Function GetFileName(ByVal typCreditor As cls_Creditor, ByVal typPayment As cls_FMS_CreditorPaymentsHeader, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars)
        Dim strFileName As String = ""
        Try
            strFileName = typEmailTemplate.Filename.Trim
            If strFileName = "" Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Exit Try
            End If
            'RECRATE FILENAME
            strFileName = Replace(strFileName, "<<PAYMENTNO>>", typPayment.PaymentNo)
            strFileName &= ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFileName
    End Function

    ''' <summary>
    ''' Prints the remittance to a PDF file at sOutputFolder &amp; TextField3 and attaches that
    ''' file. The folder is concatenated directly, so it must already end with a path separator. A
    ''' failed print gives an empty list.
    ''' </summary>
    Public Shared Function GetMailAttachment_OLD(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        Dim lstAttachements As New List(Of Net.Mail.Attachment)
        Try
            Dim attachment As Net.Mail.Attachment
            Dim strFileName As String = ""

            With typEmailLogLines
                strFileName = .TextField3
                If clsCreditorPayment.PrintRemittanceToPDF(.RefID, sOutputFolder & strFileName, typConnection) = True Then
                    attachment = New Net.Mail.Attachment(sOutputFolder & strFileName)
                    lstAttachements.Add(attachment)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstAttachements
    End Function

    ''' <summary>
    ''' Builds the attachment from an in-memory PDF stream named after TextField3, with the PDF MIME
    ''' type, so no file is written.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        Dim lstAttachements As New List(Of Net.Mail.Attachment)
        Try
            Dim attachment As Net.Mail.Attachment
            Dim strFileName As String = typEmailLogLines.TextField3
            Dim mem As IO.MemoryStream = clsCreditorPayment.GetRemittancePDFStream(typEmailLogLines.RefID, typConnection)

            ' A missing or zero-length stream returns an empty list without reporting anything.
            If mem Is Nothing OrElse mem.Length = 0 Then Exit Try

            ' Rewinds the stream so the attachment reads the PDF from its first byte.
            mem.Position = 0
            attachment = New Net.Mail.Attachment(mem, strFileName, Net.Mime.MediaTypeNames.Application.Pdf)
            lstAttachements.Add(attachment)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstAttachements
    End Function

    ''' <summary>
    ''' The class holds no resources, so this only sets the disposed flag.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
            End If
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
