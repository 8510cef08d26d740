' Builds a pending email log entry for a sales order's pro forma invoice, and when sending, prints
' that invoice to a PDF file to attach. CreateEmail loads the order by RefID, validates the
' template, resolves the debtor's receiver addresses and saves the log line filled by
' GetEmailLogLines. GetFilename turns the template filename into the PDF name stored in
' TextField3. GetMailAttachment later passes that name to the PDF printer together with an output
' folder. Failures are reported through the connection's error handler and leave default return
' values.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsEmail_ProFormaInvoice_SalesOrder
    Implements IDisposable

    ''' <summary>
    ''' Returns False when the order is missing (reported as an error with message
    ''' EmailTemplate_41), the template fails validation, no receivers exist or an exception occurs;
    ''' otherwise it returns the save result.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        CreateEmail = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typEmailReceivers As List(Of cls_Email)

            ' Get the sales order
            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrder(typEmailLogLine.RefID, typConnection, False)
            If typSalesOrder.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_41", {typEmailLogLine.RefID})), MsgBoxStyle.Critical)
                Exit Function
            End If
            ' Get template for proforma invoice
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Sales, typSalesOrder.ID, typConnection, False, 0)
            ' Unlike the pre-delivery flow, a failed validation stops here before any receivers
            ' are looked up.
            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then Exit Function

            ' Get the template's receiving email-address
            typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(typSalesOrder.CustomerID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
            ' fill In email message  
            If typEmailReceivers.Count < 1 Then Exit Function

            ' Only reached with at least one receiver; an empty list from GetEmailLogLines after
            ' an exception still goes to the save call.
            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typSalesOrder, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's log line in place. On an exception the returned list is cleared, so the
    ''' save call receives nothing partial.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typSalesOrder As cls_SalesOrder, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        GetEmailLogLines = New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then Exit Function

            Dim sOrderNo As String = ""
            Dim sCustomerEmail As String = ""

            With typSalesOrder
                ' The order and back-order numbers are joined with a dash, so OrderNo "1001" and
                ' BackOrderNo "2" give "1001-2".
                sOrderNo = .OrderNo + "-" + .BackOrderNo
                clsDebtor.GetDebtor(.CustomerID, typConnection, False, False)
            End With
            ' Despite the variable's name, the value is the PDF filename, which is stored in
            ' TextField3 below.
            sCustomerEmail = GetFilename(typSalesOrder, typEmailTemplate, typConnection)

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typSalesOrder.OrderNo
                .Sender = typEmailTemplate.Sender
                .Subject = typEmailTemplate.Subject
                ' Only the subject gets placeholders here: <<INVOICENO>> becomes the plain order
                ' number, while <<ORDERNO>> and <<DOCUMENT>> become the dashed form. The body is
                ' copied from the template unchanged.
                .Subject = Replace(.Subject, "<<INVOICENO>>", typSalesOrder.OrderNo)
                .Subject = Replace(.Subject, "<<ORDERNO>>", sOrderNo)
                .Subject = Replace(.Subject, "<<DOCUMENT>>", sOrderNo)
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ReturnTypes.ID)

                .TextField3 = sCustomerEmail
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            GetEmailLogLines.Add(typEmailLogLine)

            For Each typDocEmail In typEmailReceivers
                ' Blank addresses are skipped without any message.
                If typDocEmail.EmailAddress.Trim = "" Then Continue For
                typEmailLogLine.AddNewAddress(typDocEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ReturnTypes.NumField1, False))

            Next

        Catch ex As Exception
            GetEmailLogLines.Clear()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Replaces placeholders and always appends ".pdf". For example, "PF &lt;&lt;ORDERNO&gt;&gt;"
    ''' with OrderNo "1001" and BackOrderNo "2" gives "PF 1001-2.pdf". An exception returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetFilename(typSalesOrder As cls_SalesOrder, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As IConnectionVars) As String
        GetFilename = ""
        Try
            '  translate  filename 
            Dim sFilename As String = typEmailTemplate.Filename
            With typSalesOrder
                sFilename = Replace(sFilename, "<<ORDERNO>>", .OrderNo + "-" + .BackOrderNo)
                sFilename = Replace(sFilename, "<<DOCUMENTNO>>", .OrderNo + "-" + .BackOrderNo)
                sFilename = Replace(sFilename, "<<INVOICENO>>", .OrderNo)
                sFilename += ".pdf"
            End With
            GetFilename = sFilename

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    Public Shared Function GetMailAttachment(sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        GetMailAttachment = New List(Of Net.Mail.Attachment)
        Try
            Dim sFileName As String = ""
            Dim lRefID As Long = typEmailLogLines.RefID

            sFileName = typEmailLogLines.TextField3

            ' The printer writes the PDF into sOutputFolder under the stored filename; an
            ' attachment is only created when it reports success.
            If clsSalesOrderProFormaInvoice.PrintProFormaInvoiceToPDF(lRefID, sOutputFolder, sFileName, typConnection, False, Nothing) Then
                Dim attachportalfile As Net.Mail.Attachment
                ' The path is joined by plain concatenation, so sOutputFolder must end with a
                ' directory separator. The attachment opens the file and keeps it open until the
                ' attachment is disposed.
                attachportalfile = New Net.Mail.Attachment(sOutputFolder + sFileName)
                GetMailAttachment.Add(attachportalfile)
                attachportalfile = Nothing
            End If

            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call; the class owns no resources, so nothing else is released.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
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
