' Queues an email that sends a pro forma invoice for a sales order quote, and later builds that
' email's PDF attachment. CreateEmail loads the quote named by the log line's RefID, fetches and
' validates the template, gets recipients from the prospect or the debtor, lets GetEmailLogLines
' fill the log line, and saves it. GetFilename turns the template's filename pattern into the PDF
' name stored in TextField3. GetMailAttachment later reads that TextField3 and RefID to print and
' attach the PDF, so both sides depend on the same stored name. Errors go to the connection's
' handler instead of being thrown.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports Parameters

''' <summary>
''' The class holds only shared helpers plus the disposable pattern, so an instance carries no state
''' beyond its disposed flag.
''' </summary>
Public Class clsEmail_ProFormaInvoice_SalesQuote
    Implements System.IDisposable


    ''' <summary>
    ''' Returns True only when the save call reports success. Every early exit (no quote, template
    ''' rejected, no recipients) and every caught exception leaves it False. The incoming log line
    ''' is filled and saved in place, so the caller's object is changed.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines,
                                       ByVal typConnection As IConnectionVars) As Boolean
        Dim bIsCreated As Boolean = False
        Try
            Dim ltEmailLogLine As New List(Of cls_EmailLogLines)
            Dim ltEmail As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            ' The log line's RefID is the quote key, and the trailing False is passed on as is.
            Dim typSalesOrderQuote As cls_SalesOrder = clsSalesOrder_Quote.GetSalesOrder(typEmailLogLine.RefID, typConnection, False)
            ' An ID below 1 means no quote was found. The message includes the RefID, and Exit Try
            ' skips straight to returning False.
            If typSalesOrderQuote.ID < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_41", {typEmailLogLine.RefID})), MsgBoxStyle.Critical)
                Exit Try
            End If
            ' The template is looked up by the pro forma invoice add/update type and the quote ID.
            ' The final 0 is passed as is.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.SalesOrderProformaInvoiceAddUpdate, typSalesOrderQuote.ID, typConnection, False, 0)
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Try
            End If
            With typSalesOrderQuote
                ' A prospect ID above zero takes priority and the customer is used otherwise, so a
                ' quote with both set goes to the prospect's addresses.
                If .ProspectID > 0 Then
                    ltEmail = clsEmail_Common.GetProspect_ReceiverEmail(.ProspectID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection, 0)
                Else
                    ltEmail = clsEmail_Common.GetDebtor_ReceiverEmail(.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                End If

                ' With no addresses nothing is saved, and False is returned without any error
                ' message.
                If ltEmail.Count < 1 Then
                    Exit Try
                End If
            End With

            ltEmailLogLine = GetEmailLogLines(typSalesOrderQuote, ltEmail, typEmailTemplate, typEmailLogLine, typConnection)
            bIsCreated = clsEmailLogLines.SaveOrUpdateEmailLogLines(ltEmailLogLine, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsCreated
    End Function


    ''' <summary>
    ''' Fills the caller's log line from the template and the quote, then adds it as the only
    ''' element of the returned list. It attaches one address for each non-blank recipient. The list
    ''' is empty if there are no recipients or an exception occurs before the Add.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typSalesOrderQuote As cls_SalesOrder,
                                             ByVal typEmailReceivers As List(Of cls_Email),
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                             ByVal typEmailLogLine As cls_EmailLogLines,
                                             ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim ltEmailLogLine As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If

            Dim sFilename As String = ""
            Dim sOrderNo As String = ""

            With typSalesOrderQuote
                ' The order number text depends on the party. Prospects get OrderNo alone, while
                ' debtors get OrderNo-BackOrderNo, so OrderNo 1001 with BackOrderNo 2 gives
                ' "1001-2".
                If .ProspectID > 0 Then
                    clsProspect.GetProspect(.ProspectID, typConnection, False)
                    sOrderNo = .OrderNo
                Else
                    clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
                    sOrderNo = .OrderNo & "-" & .BackOrderNo
                End If
            End With

            sFilename = GetFilename(typSalesOrderQuote, typEmailTemplate, typConnection)
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
                .RefNo = typSalesOrderQuote.OrderNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' <<INVOICENO>> always takes the bare OrderNo, while <<ORDERNO>> and <<DOCUMENT>>
                ' take the party-dependent text. For a debtor, "Invoice <<INVOICENO>> /
                ' <<DOCUMENT>>" becomes "Invoice 1001 / 1001-2". Replace uses its default binary,
                ' case-sensitive matching here.
                .Subject = Replace(.Subject, "<<INVOICENO>>", typSalesOrderQuote.OrderNo)
                .Subject = Replace(.Subject, "<<ORDERNO>>", sOrderNo)
                .Subject = Replace(.Subject, "<<DOCUMENT>>", sOrderNo)
                ' The line status and the group status both start at the Ready status ID.
                .StatusID = CLng(clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                .GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                ' TextField3 carries the PDF name forward to GetMailAttachment, which prints to
                ' that name when the email is sent.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

                ' The list holds this same object, so addresses attached in the loop below are
                ' part of what gets returned and saved.
                ltEmailLogLine.Add(typEmailLogLine)
                ' loop thru all the emails
                For Each mail As LANTAVIA.Entities.cls_Email In typEmailReceivers
                    ' Blank or whitespace-only addresses are skipped silently. Each kept address
                    ' gets the Ready detail status taken from NumField1 of the
                    ' EMAILLOGDETAIL_STATUS parameter.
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

    ''' <summary>
    ''' &lt;&lt;QUOTENO&gt;&gt; and &lt;&lt;INVOICENO&gt;&gt; become OrderNo, and
    ''' &lt;&lt;DOCUMENTNO&gt;&gt; becomes OrderNo-BackOrderNo even for prospects. ".pdf" is then
    ''' appended, so "ProForma_&lt;&lt;DOCUMENTNO&gt;&gt;" with OrderNo 1001 and BackOrderNo 2 gives
    ''' "ProForma_1001-2.pdf". An exception returns an empty string.
    ''' </summary>
    Public Shared Function GetFilename(ByVal typSalesOrderQuote As cls_SalesOrder,
                                       ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                       ByVal typConnection As IConnectionVars) As String
        GetFilename = ""
        Try
            Dim sFilename As String = typEmailTemplate.Filename
            With typSalesOrderQuote
                Dim sDocNo As String = .OrderNo & "-" & .BackOrderNo
                sFilename = Replace(sFilename, "<<QUOTENO>>", .OrderNo)
                sFilename = Replace(sFilename, "<<DOCUMENTNO>>", sDocNo)
                sFilename = Replace(sFilename, "<<INVOICENO>>", .OrderNo)
                sFilename = sFilename & ".pdf"
            End With

            GetFilename = sFilename
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prints the pro forma PDF for the order in RefID under the TextField3 name and returns it as
    ''' a single attachment. The list is empty if printing returns False or throws. Folder and name
    ''' are joined by plain concatenation, so sOutputFolder must end with a path separator.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim ltMailAttachment As New List(Of System.Net.Mail.Attachment)
        Try
            Dim sFilename As String = ""
            With typEmailLogLines
                Dim lOrderID As Long = .RefID
                sFilename = .TextField3
                ' Only a True result from the print call leads to an attachment. The True flag and
                ' Nothing are passed as is.
                If clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(lOrderID, sOutputFolder, sFilename, typConnection, True, Nothing) = True Then
                    Dim mailAttachment = New System.Net.Mail.Attachment(sOutputFolder & sFilename)
                    ltMailAttachment.Add(mailAttachment)
                    mailAttachment = Nothing
                End If
            End With
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ltMailAttachment
    End Function

#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        ' The class holds nothing to release, so only the flag changes, and repeated calls are
        ' harmless.
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' SuppressFinalize tells the runtime not to finalize an instance that is already disposed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
