' Turns an invoice or credit-note email log line into a saved email record and later renders the
' PDF attachments for it. CreateEmail loads the invoice named by the line's RefID, picks and
' validates a template by record type, and gathers receiver addresses. It then calls
' GetEmailLogLines to fill that same line from the template and saves it. The run type goes into
' NumField1 and the attachment filename into TextField3. GetMailAttachment later reads those two
' fields back to choose a report form and render it through PrintSingleInvoice, attaching either
' the returned memory stream or the file written to the output folder.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports CentralHandlerLibrary.Handlers
Imports DBConnector
Imports LANTAVIA

Public Class clsEmail_Invoice
	  Implements IDisposable

    ''' <summary>
    ''' Shared by all calls and created lazily, bound to the connection of the first WMS attachment
    ''' call. The WMS branch of GetMailAttachment creates it before the summary check reads it, so
    ''' the summary check relies on that order.
    ''' </summary>
    Private Shared _typDebtorDefaults As clsDefaultValueVar

    ''' <summary>
    '''  Fill Email Log Line Record
    ''' </summary>
    ''' <param name="typInvoice"></param>
    ''' <param name="typEmailTemplate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetEmailLogLines(ByVal typInvoice As cls_FMS_InvoiceHeader,
                                             ByVal typEmailReceivers As List(Of cls_Email),
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines,
                                             ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)

        ' Holds at most one entry, the caller's own log line, because receivers become addresses
        ' on that line rather than extra lines. It stays empty when there are no receivers or when
        ' an error occurs before the line is added.
        Dim lstReturn As List(Of cls_EmailLogLines) = New List(Of cls_EmailLogLines)

        Try
            ' CreateEmail already stops on an empty receiver list, so this only matters for other
            ' callers; they get an empty list back and nothing to save.
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If

            Dim strFilename As String = ""
            ' The run type is derived from NumField10 through the INVOICE_RUN_TYPE parameter and
            ' stored on the line below, so GetMailAttachment can pick the report without reloading
            ' the invoice.
            Dim eInvoiceRunType As eInvoiceRunType = clsParamVar.GetEnum(typConnection, "INVOICE_RUN_TYPE", typInvoice.NumField10, ReturnTypes.NumField1, False)
            strFilename = GetFilename(typInvoice, typEmailTemplate, typConnection)

            ' The passed-in line is changed in place, so the caller's object carries all these
            ' values after the call.
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
            typEmailLogLine.RefNo = typInvoice.InvoiceNo
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.Subject = typEmailTemplate.Subject
            ' The replacements run in sequence, and both the invoice and credit-note placeholders
            ' take InvoiceNo, so one subject text serves both. For example, "Invoice <<INVOICENO>>
            ' for <<CUSTOMERNO>>" with InvoiceNo 1001 and CustCode C7 becomes "Invoice 1001 for
            ' C7".
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<INVOICENO>>", typInvoice.InvoiceNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CREDITNOTENO>>", typInvoice.InvoiceNo)
            typEmailLogLine.Subject = Replace(typEmailLogLine.Subject, "<<CUSTOMERNO>>", typInvoice.CustCode)

            ' The line and its group both start with the Awaiting status ID, looked up per
            ' connection.
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Awaiting, typConnection, ReturnTypes.ID)
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Awaiting, typConnection, ReturnTypes.ID)
            typEmailLogLine.NumField1 = eInvoiceRunType
            ' TextField3 is the contract with GetMailAttachment, which uses it as both the output
            ' file name and the attachment name.
            typEmailLogLine.TextField3 = strFilename

            'Added Option to send Invoice as one eMail with Attachments
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            ' The line is added before the address loop; because the list holds a reference,
            ' addresses added below still appear on the returned entry.
            lstReturn.Add(typEmailLogLine)

            For Each Email As cls_Email In typEmailReceivers
                ' A blank address is reported, and the loop moves on to the remaining receivers. A
                ' Nothing address throws on Trim, and the outer handler then returns the line with
                ' only the addresses added so far.
                If Email.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_18", typInvoice.ID, Email.EmailAddress)), MsgBoxStyle.Critical)
                Else
                    ' Each address receives its own detail status ID, resolved from the
                    ' EMAILLOGDETAIL_STATUS parameter.
                    typEmailLogLine.AddNewAddress(Email.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, ReturnTypes.NumField1, False))
                End If
            Next
        Catch ex As Exception
            ' Errors are reported and not rethrown, so the caller still receives whatever list was
            ' built.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn

    End Function

    ''' <summary>
    '''  Create Invoice Email Log Lines
    ''' </summary>
    ''' <param name="typEmailLogLine">Invoice email log line record</param>
    ''' <param name="typConnection">Generic connection record</param>
    ''' <returns>Success/Failure</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean

        ' Stays False unless the save below runs, so every early exit reports failure.
        Dim bResult As Boolean = False

        Try
            Dim lstEmailLogLines As List(Of cls_EmailLogLines) = New List(Of cls_EmailLogLines)
            Dim typInvoice As cls_FMS_InvoiceHeader
            Dim lstEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            ' The log line's RefID is the invoice header ID.
            typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(typEmailLogLine.RefID, typConnection)

            ' Calling Collect twice lets the second pass reclaim objects whose finalizers ran
            ' during the first.
            System.GC.Collect()
            System.GC.Collect()

            ' LANTAVIA invoices share the invoice template. Any other record type is reported, and
            ' nothing is logged for it.
            Select Case CType(clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvoice.Type_InvCred, ReturnTypes.NumField1, False), eInvoiceRecordType)
                Case eInvoiceRecordType.Invoice, eInvoiceRecordType.LANTAVIA_Invoice
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Invoice, typInvoice.ID, typConnection, False, 0)
                Case eInvoiceRecordType.CreditNote
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CreditNote, typInvoice.ID, typConnection, False, 0)
                Case Else
                    ' The record type is looked up again only to name it in the message; Exit Try
                    ' leaves the result False and saves nothing.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_26", CType(clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvoice.Type_InvCred, ReturnTypes.NumField1, False), eInvoiceRecordType).ToString, CStr(typInvoice.ID))), MsgBoxStyle.Critical)
                    Exit Try
            End Select

            System.GC.Collect()
            System.GC.Collect()

            ' An invalid template ends the call with False before any receivers are fetched.
            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then
                Exit Try
            End If

            ' Receivers come from the debtor in CustID, filtered by the template's target and
            ' receiver email type.
            lstEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typInvoice.CustID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)

            'Warehouse invoices also go to the client's email addresses
            If clsParamVar.GetEnum(typConnection, "INVOICE_RUN_TYPE", CLng(typInvoice.NumField10), ReturnTypes.NumField1, False) = eInvoiceRunType.WMS AndAlso typInvoice.NumField6 > 0 Then
                ' This is reached only for WMS run invoices with a client ID in NumField6, and it
                ' uses the same receiver email type as the debtor lookup. When the client has no
                ' such emails, its default email is added instead, unless its address is blank.
                Dim lstClientEmails As List(Of cls_Email) = clsEmail.GetEmails(ReferenceType.Client, CLng(typInvoice.NumField6), typConnection, typEmailTemplate.ReceiverEmailTypeID)
                If lstClientEmails Is Nothing OrElse lstClientEmails.Count = 0 Then
                    Dim typDefaultEmail As cls_Email = clsEmail.GetDefaultEmail(ReferenceType.Client, CLng(typInvoice.NumField6), typConnection)
                    If typDefaultEmail.EmailAddress <> "" Then
                        lstEmailReceivers.Add(typDefaultEmail)
                    End If
                Else
                    lstEmailReceivers.AddRange(lstClientEmails)
                End If
            End If

            ' Reached when neither the debtor nor the client supplied an address; the customer
            ' code is reported and the call returns False.
            If lstEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", typInvoice.CustCode)), MsgBoxStyle.Critical)
                Exit Try
            End If

            ' GetEmailLogLines fills the caller's line; the save result becomes this method's
            ' return value.
            lstEmailLogLines = GetEmailLogLines(typInvoice, lstEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            bResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)

            'Clean up memory
            typInvoice = Nothing
            ' Clearing only empties the local lists; the log line itself keeps its addresses and
            ' template values after saving.
            lstEmailReceivers.Clear()
            lstEmailReceivers = Nothing
            typEmailTemplate = Nothing
            lstEmailLogLines.Clear()

            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            ' Any exception is reported and the method returns False, or True if the save had
            ' already succeeded.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' True only when SaveOrUpdateEmailLogLines reported success.
        Return bResult

    End Function

    ''' <summary>
    '''  Get Attachment Filename from the template
    ''' </summary>
    ''' <param name="typInvoice">Invoice header record</param>
    ''' <param name="typEmailTemplate">Email template record</param>
    ''' <param name="typConnection">Generic connection record</param>
    ''' <returns>Filename</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFilename(ByVal typInvoice As cls_FMS_InvoiceHeader,
                                       ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                       ByVal typConnection As IConnectionVars) As String

        ' Returned as an empty string when the replacements throw.
        Dim strFilename As String = ""

        Try
            ' The three placeholders are replaced in turn, and ".pdf" is always appended. For
            ' example, the template "INV_<<INVOICENO>>" with InvoiceNo 1001 gives "INV_1001.pdf";
            ' a template already ending in ".pdf" would get the suffix twice.
            strFilename = Replace(Replace(Replace(typEmailTemplate.Filename, "<<INVOICENO>>", typInvoice.InvoiceNo), "<<CREDITNOTENO>>", typInvoice.InvoiceNo), "<<CUSTOMERNO>>", typInvoice.CustCode) & ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strFilename

    End Function

    ''' <summary>
    '''  GET Attachment PDF Files path
    ''' </summary>
    ''' <param name="typEmailLogLines">cls_Invoice email log line record</param>
    ''' <param name="typConnection">Generic connection record</param>
    ''' <returns>List of attachments</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        ' This stays empty for an unknown run type, a failed print or an exception. The caller
        ' owns the attachments, and disposing them releases the underlying file or stream.
        Dim lstAttachmentsList As New List(Of Net.Mail.Attachment)
        Try

            Dim lInvoiceID As Long = typEmailLogLines.RefID
            Dim bPrintResult As Boolean = False
            Dim sFilename As String = ""
            Dim eInvoiceRunType As eInvoiceRunType
            Dim typInvoice As cls_FMS_InvoiceHeader
            ' The stream stays Nothing for the EPOD and Meridian branches, because they pass no
            ' stream, so those attachments are opened from the file.
            Dim ms As IO.MemoryStream = Nothing

            ' Both values were written by GetEmailLogLines when the line was created.
            sFilename = typEmailLogLines.TextField3

            eInvoiceRunType = typEmailLogLines.NumField1
            Select Case eInvoiceRunType
                Case eInvoiceRunType.EPOD
                    ' EPOD and Meridian use fixed forms with no print form ID.
                    bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.Invoice_EPOD, sOutputFolder, sFilename, typConnection)

                Case eInvoiceRunType.Meridian
                    bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.Invoice_Meridian, sOutputFolder, sFilename, typConnection)

                Case eInvoiceRunType.Standard_invoice
                    ' Only standard invoices reload the header, since the form depends on the
                    ' record type and invoice type.
                    typInvoice = clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection)

                    Select Case clsParamVar.GetEnum(typConnection, "INVOICE_RECORD_TYPE", typInvoice.Type_InvCred, ReturnTypes.NumField1, False)
                        Case eInvoiceRecordType.CreditNote
                            bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.CreditNote, sOutputFolder, sFilename, typConnection)
                        Case Else 'eInvoiceRecordType.Invoice, eInvoiceRecordType.Pro_Forma, eInvoiceRecordType.LANTAVIA_Invoice
                            'Use Template from Debtor Document format if set and send in eMail
                            If typInvoice.NumField3 = Val(typConnection.prmParameters.GetParamID("INVOICE_TYPE", SearchParam_Types.ByValue, CStr(1), SearchParam_SortByTypes.None)) Then
                                ' This branch runs when NumField3 matches the INVOICE_TYPE
                                ' parameter looked up above; it prints the standard form with
                                ' print form ID 0, so the report's own form is used.
                                bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.StandardInvoice, sOutputFolder, sFilename, typConnection, 0, ms)
                            Else
                                ' Otherwise the debtor's document format supplies the form ID for
                                ' the customer-services layout.
                                Dim lForminvoiceid As Long = clsDebtorDocumentFormat.GetInvoiceDocumentFormID(lInvoiceID, enumLANTAVIAFormsReportItem.Invoice_with_Customers_Services, True, typConnection)
                                bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.Invoice_with_Customers_Services, sOutputFolder, sFilename, typConnection, lForminvoiceid, ms)
                            End If
                    End Select
                Case eInvoiceRunType.SalesOrder_Confirmation
                    Dim typSalesOrderPrint As New clsSalesOrderPrint
                    ' Sales-order confirmations render straight to a stream, and success is judged
                    ' only by a stream coming back; the output folder is not used.
                    ms = typSalesOrderPrint.PrintInvoicePDF(lInvoiceID, "", "", typConnection, Nothing)
                    If ms IsNot Nothing Then bPrintResult = True
                    typSalesOrderPrint.Dispose()
                Case eInvoiceRunType.WMS
                    'New template
                    If _typDebtorDefaults Is Nothing Then _typDebtorDefaults = New clsDefaultValueVar(typConnection, "DEBTOR_DEFAULTS")
                    ' The debtor defaults loaded just above are read after the print to decide
                    ' whether a separate summary is attached.
                    Dim lForminvoiceid As Long = clsDebtorDocumentFormat.GetInvoiceDocumentFormID(lInvoiceID, enumLANTAVIAFormsReportItem.Warehouse_Invoice, True, typConnection)
                    bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.Warehouse_Invoice, sOutputFolder, sFilename, typConnection, lForminvoiceid, ms)
                Case Else
                    ' No attachment follows, because bPrintResult is still False.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unknown Invoice Run Type [" & eInvoiceRunType.ToString & "]", MsgBoxStyle.Critical)
            End Select

            'Use the memory stream when one was returned
            If bPrintResult Then
                ' PrintSingleInvoice returns Nothing for an empty stream, so a report that wrote
                ' only to disk is attached from sOutputFolder & sFilename.
                If ms Is Nothing Then
                    Dim attachment As New Net.Mail.Attachment(sOutputFolder & sFilename)
                    lstAttachmentsList.Add(attachment)
                    attachment = Nothing
                Else
                    ' The stream is rewound so the attachment reads from the start; this also
                    ' covers the sales-order stream, which PrintSingleInvoice never touched.
                    ms.Position = 0
                    Dim attachment As New Net.Mail.Attachment(ms, sFilename)
                    lstAttachmentsList.Add(attachment)
                    attachment = Nothing
                End If
            End If

            ' The summary is considered only after the main WMS invoice printed successfully.
            If bPrintResult AndAlso eInvoiceRunType = eInvoiceRunType.WMS Then
                'Check if summary has be seperated 
                If _typDebtorDefaults.GetValue_DefaultValue("PRINT_WMS_SUMMARY_SEPARATELY") = clsYesNoVar.Yes(typConnection) Then
                    'Add Summary PDF in attachment
                    Dim sSummaryFilename As String = typConnection.chlHandler.GetMLMessage("WarehouseInvoice_Summary_AttachmentFileName", clsInvoiceHeader.GetFMS_InvoiceHeader(lInvoiceID, typConnection).InvoiceNo)
                    ' The summary is printed without a stream, using the debtor's summary form, to
                    ' a file named from a multilingual message containing the invoice number. It
                    ' is then attached from that file.
                    Dim lForminvoiceid As Long = clsDebtorDocumentFormat.GetInvoiceDocumentFormID(lInvoiceID, enumLANTAVIAFormsReportItem.Warehouse_Invoice_Summary, True, typConnection)
                    bPrintResult = PrintSingleInvoice(lInvoiceID, enumLANTAVIAFormsReportItem.Warehouse_Invoice_Summary, sOutputFolder, sSummaryFilename, typConnection, lForminvoiceid)
                    Dim attachment As New Net.Mail.Attachment(sOutputFolder & sSummaryFilename)
                    lstAttachmentsList.Add(attachment)
                    attachment = Nothing
                End If
            End If

            'Clean up memory
            System.GC.Collect()
            System.GC.Collect()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The caller receives the list even after an error, possibly holding only the main invoice
        ' attachment.
        Return lstAttachmentsList

    End Function

    ''' <summary>
    ''' Purpose : Print Single Invoice
    ''' </summary>
    ''' <param name="lInvoiceID">Invoice ID</param>
    ''' <param name="eReportItem">Print Form Report Item</param>
    ''' <param name="sOutputFolder">Output Folder</param>
    ''' <param name="sFilename">Filename</param>
    ''' <param name="msPDFContents">Output Memoryt stream [optional]</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <param name="lPrintFormID">Print Form ID [optional] default = 0</param>
    ''' <returns>Success/Failure</returns>
    ''' <remarks></remarks>
    Public Shared Function PrintSingleInvoice(lInvoiceID As Long,
                                              eReportItem As enumLANTAVIAFormsReportItem,
                                              sOutputFolder As String,
                                              sFilename As String,
                                              typConnection As IConnectionVars,
                                              Optional lPrintFormID As Long = 0,
                                              Optional ByRef msPDFContents As IO.MemoryStream = Nothing) As Boolean

        ' Returned False on any exception.
        Dim bSuccess As Boolean = False

        Try
            ' A fresh stream replaces whatever the caller passed. Because the parameter is ByRef,
            ' the caller ends up with the report's stream, Nothing, or this empty stream if an
            ' exception occurs.
            msPDFContents = New IO.MemoryStream

            ' The report gets the output file path and the stream, so it can deliver through
            ' either. The form ID passed here is set again below only when it is positive.
            Dim rep As New clsLANTAVIAForms(typConnection, eReportItem, enumLANTAVIAFormsOutputDestination.PDF_Filestream, lPrintFormID)
            rep.Criteria.Item("InvoiceID") = lInvoiceID
            rep.ReportDestination = enumLANTAVIAFormsOutputDestination.PDF_Filestream
            rep.ReportFilename = sOutputFolder & sFilename
            rep.ReportStream = msPDFContents
            If lPrintFormID > 0 Then
                rep.PrintFormID = lPrintFormID
            End If
            rep.SetLegacyArguments(lInvoiceID, sOutputFolder, sFilename)

            ' Print's result is the method's result, independent of whether the stream received
            ' content.
            bSuccess = rep.Print
            ' The stream is read back from the report before disposing, since the report may have
            ' replaced it.
            msPDFContents = rep.ReportStream
            rep.Dispose()
            ' An empty stream becomes Nothing, which tells GetMailAttachment to attach the file
            ' instead; a filled stream is rewound to position 0.
            If msPDFContents IsNot Nothing AndAlso msPDFContents.Length = 0 Then
                msPDFContents = Nothing
            ElseIf msPDFContents IsNot Nothing Then
                msPDFContents.Position = 0
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    '''  Get Debtor Email Format
    ''' </summary>
    ''' <param name="lInvoiceID">Invoice ID</param>
    ''' <param name="typConnection">Connection Record</param>
    ''' <returns>WMS Email Format</returns>
    ''' <remarks></remarks>
    Private Shared Function GetDebtorEmailFormatID(ByVal lInvoiceID As Long, ByVal typConnection As IConnectionVars) As Long

        Dim lResult As Long

        Try
            Dim strSQL As String = ""

            strSQL = "SELECT Debtor.WMSInvoiceEmailFormatID " & _
                     "FROM FMS_InvoiceHeader " & _
                     "INNER JOIN Debtor ON Debtor.ID = FMS_InvoiceHeader.CustID " & _
                     "WHERE FMS_InvoiceHeader.ID = " & lInvoiceID

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.True
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    lResult = ds.Tables(0).Rows(0).Item("WMSInvoiceEmailFormatID")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lResult

    End Function

#Region " IDisposable Support "

    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then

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

End Class 'clsEmail_Invoice
