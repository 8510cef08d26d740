' Queues a purchase order email to a supplier, and later produces its PDF attachment. CreateEmail
' loads the order from the log line's RefID along with its creditor, picks the purchase order or
' foreign order template by the run type passed in, and validates it. It then gets the supplier's
' addresses and has GetEmailLogLines fill the log line before saving it. GetFileName sets the PDF
' name stored in TextField3, which GetMailAttachment later reads together with RefID to print and
' attach the PDF. Failures are reported through the connection's handler, not thrown.
Imports System.Threading.Thread
Imports LANTAVIA.Entities
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports Parameters

Public Class clsEmail_PurchaseOrder
    Implements System.IDisposable

    ''' <summary>
    ''' Returns True only if the save succeeds. iEmailLogLinesTypeID chooses the template:
    ''' PurchaseOrder maps to the PurchaseOrder type and PurchaseForecast maps to
    ''' PurchaseForeignOrder. The order's EnteredByID is passed into the template lookup.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines,
                                       ByVal iEmailLogLinesTypeID As Integer,
                                       ByVal typConnection As IConnectionVars) As Boolean
        Dim bIsCreated As Boolean = False
        Try
            Dim ltEmailLogLine As New List(Of cls_EmailLogLines)
            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim ltEmail As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim typCreditor As cls_Creditor

            typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(typEmailLogLine.RefID, typConnection, False)
            ' The creditor comes from the order's SupplierID. Its Code appears in error messages
            ' and is copied into TextField1.
            typCreditor = clsCreditor.GetCreditor(typPurchaseOrder.SupplierID, typConnection, True)
            ' A run type matching neither case leaves the newly created empty template, which then
            ' goes to validation.
            Select Case iEmailLogLinesTypeID
                Case EnumEmailLogDetailRunType.PurchaseOrder
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.PurchaseOrder, typPurchaseOrder.ID, typConnection, False, typPurchaseOrder.EnteredByID)
                Case EnumEmailLogDetailRunType.PurchaseForecast
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.PurchaseForeignOrder, typPurchaseOrder.ID, typConnection, False, typPurchaseOrder.EnteredByID)
            End Select


            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                Exit Try
            End If

            ' The order's SupplierSenderReceiverID is passed along with the template's receiver
            ' settings.
            ltEmail = clsEmail_Common.GetCreditor_ReceiverEmail(typPurchaseOrder.SupplierID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID,
                                                typConnection, typPurchaseOrder.SupplierSenderReceiverID)

            ' An empty recipient list is reported with the creditor code before False is returned.
            If ltEmail.Count < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_29", {typCreditor.Code})), MsgBoxStyle.Critical)
                Exit Try
            End If

            ltEmailLogLine = GetEmailLogLines(typCreditor, typPurchaseOrder, ltEmail, typEmailTemplate, typEmailLogLine, typConnection)
            bIsCreated = clsEmailLogLines.SaveOrUpdateEmailLogLines(ltEmailLogLine, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bIsCreated
    End Function

    ''' <summary>
    ''' Fills the caller's log line in place, adds it as the single entry of the returned list, and
    ''' attaches the supplier addresses. An exception before the Add yields an empty list.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typCreditor As cls_Creditor,
                                            ByVal typPurchaseOrder As cls_PurchaseOrder,
                                            ByVal typEmailReceivers As List(Of cls_Email),
                                            ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                            ByVal typEmailLogLine As cls_EmailLogLines,
                                            ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim ltEmailLogLine As New List(Of cls_EmailLogLines)
        Dim sFilename As String
        Try
            sFilename = ""
            ' sFilename is empty when the template has no filename pattern or an error occurred.
            sFilename = GetFileName(typCreditor, typPurchaseOrder, typEmailTemplate, typConnection)
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
                .RefNo = typPurchaseOrder.OrderNo
                .Sender = typEmailTemplate.Sender
                .TextField1 = typCreditor.Code
                ' Only <<ORDERNO>> is substituted in the subject, so "PO <<ORDERNO>>" with OrderNo
                ' 5005 becomes "PO 5005".
                .Subject = Replace(typEmailTemplate.Subject, "<<ORDERNO>>", typPurchaseOrder.OrderNo)
                sFilename = Replace(sFilename, "<<ORDERNO>>", typPurchaseOrder.OrderNo)
                ' The line status and the group status both start as Ready.
                .StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, typConnection, LANTAVIA.Enums.ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.Ready, typConnection, LANTAVIA.Enums.ReturnTypes.ID)
                ' TextField3 is where GetMailAttachment later reads the PDF name.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

                ' The list holds this same object, so the addresses attached below are saved with
                ' it.
                ltEmailLogLine.Add(typEmailLogLine)

                ' loop thru all the emails
                For Each mail As LANTAVIA.Entities.cls_Email In typEmailReceivers
                    ' A blank address is reported with the creditor code and skipped, and the
                    ' remaining addresses are still processed.
                    If mail.EmailAddress.Trim = "" Then
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_30", {typCreditor.Code, mail.EmailAddress})), MsgBoxStyle.Critical)
                    Else
                        ' Each valid address gets the Ready detail status from NumField1 of the
                        ' EMAILLOGDETAIL_STATUS parameter.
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
    ''' Trims the template pattern, replaces &lt;&lt;ORDERNO&gt;&gt;, and appends ".pdf", so
    ''' "PO_&lt;&lt;ORDERNO&gt;&gt;" with OrderNo 5005 gives "PO_5005.pdf". An empty pattern is
    ''' reported with the template name and returns an empty string, as does any exception.
    ''' </summary>
    Private Shared Function GetFileName(ByVal typCreditor As cls_Creditor,
                                        ByVal typPurchaseOrder As cls_PurchaseOrder,
                                        ByVal typEmailTemplate As cls_EmailDocumentTemplate,
                                        ByVal typConnection As IConnectionVars)
        Dim sFilename As String = ""
        Try
            sFilename = typEmailTemplate.Filename.Trim
            If sFilename = "" Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Exit Try
            End If
            sFilename = Replace(sFilename, "<<ORDERNO>>", typPurchaseOrder.OrderNo)
            sFilename = sFilename & ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sFilename
    End Function

    ''' <summary>
    ''' Prints the purchase order named by RefID to the folder under the TextField3 name and returns
    ''' it as one attachment. The list is empty if printing returns False or throws. Folder and name
    ''' are concatenated directly, so the folder must end with a path separator.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim ltMailAttachment As New List(Of System.Net.Mail.Attachment)
        Try
            Dim sFilename As String = ""
            With typEmailLogLines
                Dim lOrderID As Long = .RefID
                sFilename = .TextField3
                If clsPurchaseOrder.PrintPurchaseOrderToPDF(lOrderID, sOutputFolder, sFilename, typConnection, Nothing) = True Then
                    Dim mailAttachment = New System.Net.Mail.Attachment(sOutputFolder & sFilename)
                    ltMailAttachment.Add(mailAttachment)
                End If
            End With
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
