' Queues a quotation email for a sales order quote and later prints its PDF attachment.
' CreateEmail loads the quote by the log line's RefID, gets and validates the Quote template, and
' takes receivers from the prospect when ProspectID is positive, or from the customer otherwise.
' GetEmailLogLines fills the passed log line, using the same prospect-or-customer choice for the
' subject tokens, and CreateEmail saves it. GetFilename derives the attachment name stored in
' TextField3; at send time GetMailAttachment reads it and RefID to print the quotation form to a
' PDF file and attach it. Errors are reported through the connection's handler, leaving False or
' an empty list.
Imports CentralHandlerLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmail_SalesOrderQuote
    Implements IDisposable

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Returns True only after the log lines are saved; an unknown quote, an invalid template, no
    ''' receivers or any exception leaves it False. typEmailLogLine is filled in place.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim logCreateEmail As Boolean = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typSalesOrderQuote As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrder(typEmailLogLine.RefID, typConnection, False)

            ' An ID below 1 means no order was found for RefID, and the message shows RefID.
            If typSalesOrderQuote.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_41", {typEmailLogLine.RefID})), MsgBoxStyle.Critical)
                Exit Try
            End If


            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(enumEmailAndExportType.Quote, typSalesOrderQuote.ID, typConnection, False, 0)
            ' A failed validation exits with False.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

            With typSalesOrderQuote
                ' A positive ProspectID takes precedence, so the customer is used only when no
                ' prospect is set.
                If .ProspectID > 0 Then
                    'GET RECEIVER EMAIL ADDRESSES
                    typEmailReceivers = clsEmail_Common.GetProspect_ReceiverEmail(.ProspectID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
                Else
                    'GET RECEIVER EMAIL ADDRESSES
                    typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                End If
            End With

            'IF NO RECEIVERS EXIT FUNCTION
            If typEmailReceivers.Count < 1 Then Exit Try

            'GET EMAIL LOG LINES STRUCTURE
            typEmailLogLines = GetEmailLogLines(typSalesOrderQuote, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            logCreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

            ' After saving, the references are dropped and the lists cleared; this does not undo
            ' the save, and the caller's log line object is left intact.
            typSalesOrderQuote = Nothing
            typEmailReceivers.Clear()
            typEmailReceivers = Nothing
            typEmailTemplate = Nothing
            typEmailLogLines.Clear()
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return logCreateEmail
    End Function

    ''' <summary>
    ''' Returns an empty list when there are no receivers. Otherwise it returns a one-element list
    ''' holding typEmailLogLine, filled from the template, the quote and the prospect or customer,
    ''' with each non-blank receiver added as an address on that line.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typSalesOrderQuote As cls_SalesOrder, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Try

            Dim strFileName As String = ""
            Dim strDebtorNo As String = ""
            Dim strDebtorName As String = ""

            ' Number and name come from the prospect or the debtor by the same ProspectID rule as
            ' CreateEmail, so the subject names the party whose addresses were used.
            With typSalesOrderQuote
                If .ProspectID > 0 Then
                    Dim typProspect As cls_Prospect = clsProspect.GetProspect(.ProspectID, typConnection, False)
                    strDebtorNo = typProspect.ProspectNo
                    strDebtorName = typProspect.ProspectName
                Else
                    Dim typCustomer As cls_Debtor = clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
                    strDebtorNo = typCustomer.DebtorNo
                    strDebtorName = typCustomer.DebtorName
                End If
            End With

            strFileName = GetFilename(typSalesOrderQuote, typEmailTemplate, typConnection)
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
            typEmailLogLine.RefNo = typSalesOrderQuote.OrderNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.Subject = typEmailTemplate.Subject

            ' The tokens are replaced in turn, e.g. "Quote <<QUOTENO>> for <<CUSTOMERNAME>>" with
            ' OrderNo "Q7" and name "ABC" gives "Quote Q7 for ABC".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<QUOTENO>>", typSalesOrderQuote.OrderNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNO>>", strDebtorNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNAME>>", strDebtorName)
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Readytobesent, typConnection, ReturnTypes.ID)
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Readytobesent, typConnection, ReturnTypes.ID)
            typEmailLogLine.TextField3 = strFileName
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            typEmailLogLines.Add(typEmailLogLine)
            For Each typEmailReceiver As cls_Email In typEmailReceivers
                ' Blank addresses are skipped silently, with no handler message.
                If typEmailReceiver.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typEmailReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Readytobesent, ReturnTypes.NumField1, False))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogLines
    End Function

    ''' <summary>
    ''' Replaces the quote token in the template filename and appends ".pdf". There is no blank
    ''' check, so an empty template filename yields just ".pdf".
    ''' </summary>
    Public Shared Function GetFilename(ByVal typSalesOrderQuote As cls_SalesOrder, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars) As String
        Dim strFileName As String = ""
        Try
            strFileName = Replace(typEmailTemplate.Filename, "<<QUOTENO>>", typSalesOrderQuote.OrderNo) & ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFileName
    End Function

    ''' <summary>
    ''' Prints the Quotation form for RefID to a PDF at sOutputFolder &amp; TextField3 and attaches
    ''' that file only when Print returns True. The folder must end with a separator.
    ''' </summary>
    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        Dim lstAttachements As New List(Of Net.Mail.Attachment)
        Try
            Dim blnPrinted As Boolean = False
            Dim lngID As Long
            Dim strFileName As String = ""

            lngID = typEmailLogLines.RefID
            strFileName = typEmailLogLines.TextField3
            Dim lantaviaForms As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Quotation)
            ' The inner Finally disposes the forms object even if Print throws; the outer Catch
            ' then reports the error and returns the empty list.
            Try
                lantaviaForms.Criteria.Item("ID") = lngID
                lantaviaForms.ReportDestination = enumLANTAVIAFormsOutputDestination.ExportPDF
                lantaviaForms.ReportFilename = sOutputFolder & strFileName
                lantaviaForms.SetLegacyArguments(lngID, sOutputFolder, strFileName)
                blnPrinted = lantaviaForms.Print()
            Finally
                lantaviaForms.Dispose()
            End Try

            If blnPrinted = True Then
                ' The attachment opens the printed file from disk, so it must still exist when
                ' this line runs.
                Dim attachment As New Net.Mail.Attachment(sOutputFolder & strFileName)
                lstAttachements.Add(attachment)
                attachment = Nothing
            End If
            GC.Collect()
            GC.Collect()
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
