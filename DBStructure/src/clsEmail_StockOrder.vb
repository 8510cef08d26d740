' Queues an email for one stock order and produces its PDF attachment as a file. CreateEmail loads
' the order, its template and the receivers of the order's customer. GetEmailLogLines then fills
' the caller's log line, expanding subject and file-name tokens from a mail-merge row keyed
' "<<COLUMN>>", and stores the attachment name in TextField1. GetMailAttachment later prints the
' stock order report to sOutputFolder plus that name and attaches the file, so RefID and
' TextField1 must have been saved by CreateEmail first. Errors go to the connection's handler and
' give False or empty results.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

Public Class clsEmail_StockOrder
    Implements IDisposable


    ''' <summary>
    ''' typEmailLogLine.RefID is the stock order ID. Returns True only when the save succeeds.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim EmailLogLine As New List(Of LANTAVIA.Entities.cls_EmailLogLines)
            Dim ReceiverEmail As List(Of LANTAVIA.Entities.cls_Email)
            Dim EmailTemplate As New LANTAVIA.Entities.cls_EmailDocumentTemplate


            Dim StockOrder As LANTAVIA.Entities.cls_StockOrder = clsStockOrder.GetStockOrder(typEmailLogLine.RefID, typConnection, False)

            ' An ID below 1 means the lookup found no order, and the EmailTemplate_37 message
            ' shows the RefID that was asked for.
            If (StockOrder.ID < 1) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_37", CStr(typEmailLogLine.RefID))), MsgBoxStyle.Critical)
                Exit Try
            End If
            EmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.StockOrder, StockOrder.ID, typConnection, False, 0L)
            If (Not (clsEmailTemplate.ValidateEmailTemplate(EmailTemplate, typConnection))) Then Exit Try

            ' Receivers are looked up for the order's customer, not the order itself. With none,
            ' the method returns False without logging.
            ReceiverEmail = clsEmail_Common.GetDebtor_ReceiverEmail(StockOrder.Customer.ID, EmailTemplate.TemplateForID, EmailTemplate.ReceiverEmailTypeID, typConnection)
            If (ReceiverEmail.Count < 1) Then Exit Try

            blnReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(StockOrder, ReceiverEmail, EmailTemplate, typEmailLogLine, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Fills the caller's log line in place and returns it as the only item. The list is empty if
    ''' there are no receivers or an exception occurs first.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typStockOrder As LANTAVIA.Entities.cls_StockOrder, typEmailReceivers As List(Of LANTAVIA.Entities.cls_Email), typEmailTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate, typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines,
                                             typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_EmailLogLines)

        Dim EmailLogLines As New List(Of LANTAVIA.Entities.cls_EmailLogLines)
        Try

            If (typEmailReceivers.Count < 1) Then Exit Try


            Dim ht As New Hashtable
            ' Only row 0 of the merge view is used. Each column name is upper-cased and wrapped,
            ' so column "OrderNo" with value 5001 gives key "<<ORDERNO>>" and value "5001". An
            ' empty view, or two columns whose names differ only in case, throws in this loop; the
            ' Catch then returns an empty list.
            Dim dv As DataView = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection, 0L)

            For Each col As DataColumn In dv.Table.Columns
                ht.Add("<<" & col.ColumnName.ToUpper & ">>", dv.Item(0)(col.ColumnName).ToString)
            Next

            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo

                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString

                ' RefNo holds the order's customer reference, not the order number.
                .RefNo = typStockOrder.CustomerReference
                .Sender = typEmailTemplate.Sender

                .Subject = typEmailTemplate.Subject
                ' <<CUSTOMERREFERENCE>> is replaced first, ignoring case (Text compare); the other
                ' tokens are then filled from the merge table.
                .Subject = Replace(.Subject, "<<CUSTOMERREFERENCE>>", typStockOrder.CustomerReference, , , CompareMethod.Text)
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, ht, typConnection)

                ' Both the line status and the group status start as the ID of the NEW status.
                .StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.NEW_val, typConnection, LANTAVIA.Enums.ReturnTypes.ID))
                .GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.NEW_val, typConnection, LANTAVIA.Enums.ReturnTypes.ID))

                ' The file name goes through the same merge values as the subject. The ".pdf"
                ' check ignores case, so a name ending in ".PDF" gets no second extension.
                .TextField1 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, ht, typConnection)
                If (Not (.TextField1.ToUpper.EndsWith(".PDF"))) Then .TextField1 &= ".pdf"

                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            EmailLogLines.Add(typEmailLogLine)

            ' Blank addresses are skipped without logging; each other address gets the NEW detail
            ' status.
            For Each Receiver As LANTAVIA.Entities.cls_Email In typEmailReceivers
                If (Receiver.EmailAddress.Trim <> "") Then
                    typEmailLogLine.AddNewAddress(Receiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.NEW_val, LANTAVIA.Enums.ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return EmailLogLines
    End Function

    ''' <summary>
    ''' sOutputFolder is joined to the name with no separator added, so it must end with one: folder
    ''' "out\" and TextField1 "SO5001.pdf" give "out\SO5001.pdf". The report is filtered by
    ''' StockOrderID = RefID.
    ''' </summary>
    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As LANTAVIA.Entities.cls_EmailLogLines, typConnection As IConnectionVars) As List(Of System.Net.Mail.Attachment)
        Dim lstAttach As New List(Of System.Net.Mail.Attachment)
        Try
            Dim sFilename As String = typEmailLogLines.TextField1

            Dim lngTemplateFormID As Int64 = -1
            ' A form ID is looked up for this order. Only a positive result overrides the report's
            ' default PrintFormID; otherwise the default layout prints.
            lngTemplateFormID = clsDebtorDocumentFormat.GetDocumentFormIDByReferenceID(typEmailLogLines.RefID, LANTAVIA.Enums.enumLANTAVIAFormsReportItem.ReportStockOrder, True, typConnection)

            Dim ReportID As enumLANTAVIAFormsReportItem = LANTAVIA.Enums.enumLANTAVIAFormsReportItem.ReportStockOrder
            With New clsLANTAVIAForms(typConnection, ReportID, LANTAVIA.Enums.enumLANTAVIAFormsOutputDestination.File)
                .Criteria("StockOrderID") = typEmailLogLines.RefID
                .ReportDestination = LANTAVIA.Enums.enumLANTAVIAFormsOutputDestination.File
                .ReportFilename = sOutputFolder & sFilename
                If (lngTemplateFormID > 0) Then .PrintFormID = lngTemplateFormID
                .SetLegacyArguments(typEmailLogLines.RefID, sOutputFolder, sFilename)

                ' The file is attached only when Print returns True; otherwise the list stays
                ' empty.
                If (.Print) Then
                    lstAttach.Add(New System.Net.Mail.Attachment(sOutputFolder & sFilename))
                End If
                ' The report object is disposed here, before the method returns.
                .Dispose()
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstAttach
    End Function

#Region "Dispose Objects..."
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        ' The flag is set on every call, so later calls skip the block; the class holds no
        ' resources to release.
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
    ''' Returns the fixed name "test.pdf" whatever connection is passed.
    ''' </summary>
    Private Shared Function GetFilename(typConnection As IConnectionVars) As String
        Dim sReturn As String = Nothing
        Try
            sReturn = "test.pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Expands only &lt;&lt;ORDERNO&gt;&gt; from the order, case-sensitively, then always appends
    ''' ".pdf". The result is always a String, even though the declared type is Object. A blank
    ''' template name is logged and gives "".
    ''' </summary>
    Private Shared Function GetFilename(typStockOrder As LANTAVIA.Entities.cls_StockOrder, typEmailTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate, typConnection As IConnectionVars) As Object
        Dim sReturn As String = ""
        Try
            sReturn = typEmailTemplate.Filename.Trim

            If (sReturn = "") Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Exit Try
            End If

            sReturn = Replace(sReturn, "<<ORDERNO>>", typStockOrder.OrderNo, , , CompareMethod.Binary)
            sReturn &= ".pdf"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturn
    End Function
End Class
