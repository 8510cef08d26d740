' Queues the email for a creditor credit note and produces its PDF attachment. CreateEmail loads
' the creditor invoice named by the log line's RefID and accepts it only when its AdjustNoteFlag
' marks a GL/VAT credit note. It then fetches and validates the matching template and collects the
' creditor's receiver addresses. Everything goes to GetEmailLogLines, whose result is saved
' through clsEmailLogLines.SaveOrUpdateEmailLogLines. GetFilename builds the attachment name kept
' in TextField3, which GetMailAttachment later reads to print the invoice to PDF in the output
' folder and attach it.
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsResErrorHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Net.Mail


Public Class clsEmail_CreditorInvoice
    Implements IDisposable
#Region "Private Functions"

    ''' <summary>
    ''' Fills the given log line from the template and invoice, puts it in the returned list, then
    ''' adds one recipient per non-blank receiver address. With no receivers it returns an empty
    ''' list and leaves the log line untouched.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typCreditorInvoice As cls_FMS_CreditorInvoice, typCreditor As cls_Creditor, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLineList As New List(Of cls_EmailLogLines)

        Try

            If typEmailReceivers.Count < 1 Then GoTo GetEmailLogLinesException

            Dim typReceiver As cls_Email
            Dim strAttachment As String = ""
            'Get attached file
            strAttachment = GetFilename(typCreditorInvoice, typCreditor, typEmailTemplate, typConnection)

            'Put value in EmailLogLine
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .CC = typEmailTemplate.CCEmail
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typCreditorInvoice.InvoiceNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' Subject placeholders are matched case-insensitively, so <<invoiceno>> is
                ' replaced as well as <<INVOICENO>>.
                .Subject = Replace(.Subject, "<<INVOICENO>>", typCreditorInvoice.InvoiceNo, 1, -1, vbTextCompare)
                .Subject = Replace(.Subject, "<<CREDITORCODE>>", typCreditor.Code, 1, -1, vbTextCompare)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.id)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.id)
                ' The invoice's AdjustNoteFlag is carried on the line in NumField1.
                .NumField1 = typCreditorInvoice.AdjustNoteFlag
                ' GetMailAttachment reads this filename back to name and locate the PDF.
                .TextField3 = strAttachment
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            'Add this emailLogLine to the List
            typEmailLogLineList.Add(typEmailLogLine)

            'Add the Email Receivers
            For Each typReceiver In typEmailReceivers
                ' A blank address is reported with EmailTemplate_36, carrying the invoice ID and
                ' the address, and is skipped; the remaining receivers are still added.
                If typReceiver.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_36", {typCreditorInvoice.ID, typReceiver.EmailAddress})), vbCritical)
                Else
                    typEmailLogLine.AddNewAddress(typReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.New_, ReturnTypes.NumField1, False))
                End If
            Next

' Both labels mark the common exit; an empty receiver list jumps here.
Continue_Function:
GetEmailLogLinesException:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typEmailLogLineList
    End Function

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Returns True only when the log lines were saved; every earlier rejection leaves bRet False.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try

            Dim typEmailLogLineList As New List(Of cls_EmailLogLines)
            Dim typCreditorInvoice As cls_FMS_CreditorInvoice
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typReceiverList As List(Of cls_Email)
            Dim typCreditor As cls_Creditor

            ' Get data from typEmailLogLine
            typCreditorInvoice = clsCreditorInvoice.GetFMS_CreditorInvoice(typEmailLogLine.RefID, typConnection, True, False)
            ' Forces two garbage collections after the invoice load; the same pair follows each
            ' later heavy step.
            GC.Collect()
            GC.Collect()

            ' Get the Email Template
            ' Which email template to use depends on the AdjustNoteFlag of the invoice
            Select Case typCreditorInvoice.AdjustNoteFlag
                ' Only an invoice flagged tCreditNoteGLVat is emailed, and it uses the
                ' CreditorCreditNote template.
                Case eCreditorInvoiceRecType.tCreditNoteGLVat
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CreditorCreditNote, typCreditorInvoice.ID, typConnection, False, 0)
                ' Every other flag value is logged with EmailTemplate_35, carrying the flag and
                ' the invoice ID, and the method returns False.
                Case Else
                    ' Need to logged wrongly flagged or un-flagged notes are extracted!!!
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_35", {typCreditorInvoice.AdjustNoteFlag, typCreditorInvoice.ID})), vbCritical)
                    GoTo CreateEmailException
            End Select

            GC.Collect()
            GC.Collect()

            ' Validate typEmailTemplate
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                GoTo CreateEmailException
            End If

            ' Get receiver
            typReceiverList = clsEmail_Common.GetCreditor_ReceiverEmail(typCreditorInvoice.CreditorID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)

            ' Get Creditor object
            typCreditor = clsCreditor.GetCreditor(typCreditorInvoice.CreditorID, typConnection, True)

            ' Check validity
            If typReceiverList.Count < 1 Then
                ' The creditor is loaded before this check so that its code can appear in the
                ' EmailTemplate_34 message.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_34", {typCreditor.Code})), vbCritical)
                GoTo CreateEmailException
            End If

            'Get the list of EmailLogLines
            typEmailLogLineList = GetEmailLogLines(typCreditorInvoice, typCreditor, typReceiverList, typEmailTemplate, typEmailLogLine, typConnection)

            'save the list of EmailLogLine for processing
            bRet = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLineList, typConnection)

            'Release Memory
            typCreditorInvoice = Nothing
            typCreditor = Nothing
            ' Drops the local references after the save; the result already held in bRet is
            ' unaffected.
            typReceiverList.Clear()
            typReceiverList = Nothing
            typEmailTemplate = Nothing
            typEmailLogLineList.Clear()

            GC.Collect()
            GC.Collect()

' All rejections jump here and return False.
CreateEmailException:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bRet
    End Function

#End Region


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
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

    ''' <summary>
    ''' Replaces every &lt;&lt;INVOICENO&gt;&gt; and &lt;&lt;CREDITORCODE&gt;&gt; case-insensitively
    ''' and appends .pdf. For example "CN_&lt;&lt;INVOICENO&gt;&gt;_&lt;&lt;CREDITORCODE&gt;&gt;"
    ''' with invoice 123 and creditor ABC gives "CN_123_ABC.pdf". Unlike the CRM note version, the
    ''' pattern is not trimmed.
    ''' </summary>
    Public Shared Function GetFilename(typCreditorInvoice As cls_FMS_CreditorInvoice, typCreditor As cls_Creditor, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As IConnectionVars) As String
        Dim strReturn As String = ""

        Try

            strReturn = Replace(typEmailTemplate.Filename, "<<INVOICENO>>", typCreditorInvoice.InvoiceNo, 1, -1, vbTextCompare)
            strReturn = Replace(strReturn, "<<CREDITORCODE>>", typCreditor.Code, 1, -1, vbTextCompare)
            strReturn &= ".pdf" ' Add the pdf bit

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strReturn
    End Function

    ''' <summary>
    ''' Expects a log line saved by CreateEmail, where RefID is the invoice ID and TextField3 the
    ''' PDF filename. Folder and filename are joined by plain concatenation, so sOutputFolder must
    ''' end with a path separator, e.g. "C:\Out\" plus "CN_123_ABC.pdf".
    ''' </summary>
    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Attachment)
        Dim listAttachment As New List(Of Attachment)
        Try

            With typEmailLogLines

                ' The file is attached only when printing reports success; otherwise the list
                ' comes back empty.
                If clsCreditorInvoice.PrintInvoiceToPDF(.RefID, sOutputFolder & .TextField3, typConnection) Then
                    'Put the file as an attachment
                    Dim typAttachment As New Attachment(sOutputFolder & .TextField3)
                    listAttachment.Add(typAttachment)
                End If

            End With

            GC.Collect()
            GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return listAttachment
    End Function
End Class
