' Builds pending email log entries for a consignment and later renders the PDF attachment for such
' an entry. CreateEmail loads the consignment and debtor named by the log line's RefID. It picks a
' template and a set of receivers from the consignment email type held in NumField1, then saves
' the result of GetEmailLogLines through clsEmailLogLines.SaveOrUpdateEmailLogLines.
' GetEmailLogLines fills the sender, subject, body and attachment filename into that same log line
' object, and GetMailAttachment reads the filename back from TextField3 to print the matching
' document. Failures are reported through the connection's handler instead of being thrown, so
' callers see False or empty results.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary
Imports System.Net.Mail
Public Class clsEmail_Consignment
    Implements IDisposable

    'IDisposable
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Fills the passed log line in place and returns a list holding only that line. The list is
    ''' empty when there are no receivers or the mail-merge query returns no rows. If an exception
    ''' occurs after the line has been added, the line is still returned with whatever addresses it
    ''' had gained by then.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typDebtor As cls_Debtor, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)

        Dim arrLogLines As New List(Of cls_EmailLogLines)

        Try
            ' CreateEmail makes the same check, but this guard still stops direct callers from
            ' building a line with no recipients.
            If typEmailReceivers.Count < 1 Then
                Return arrLogLines
            End If

            Dim lDepotID As Long
            Dim sDepotCode As String = ""
            Dim sSentAs As String = ""

            ' The depot comes only from the sender area's own DepotID. Unlike CreateEmail's
            ' ADHOC_SENDER branch, no fallback to the area's default depot is tried here.
            lDepotID = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.SenderAreaID, typConnection).DepotID
            sSentAs = clsEmail.GetEmail(ReferenceType.Depot, lDepotID, typEmailTemplate.SenderEmailTypeID, typConnection).EmailAddress

            sDepotCode = clsTMS_Depot.GetTMS_Depot(lDepotID, typConnection, False).Code

            Dim sFilename As String = ""
            ' NumField1 is compared with an EnumEmailAndExportType value here, but CreateEmail and
            ' GetMailAttachment read it as EnumConsignmentEmailType. In this branch the filename
            ' gets no ".pdf" suffix, unlike GetFilename.
            If typEmailLogLine.NumField1 = EnumEmailAndExportType.Print_LabelReport Then
                Dim hTable As New Hashtable
                Dim dvData As DataView
                dvData = clsMailMerge.GetMailMergeData(CType(typEmailLogLine._HeaderEmailAndExportType, EnumEmailAndExportType), typEmailLogLine.RefID, typConnection, 0)
                If dvData.Table.Rows.Count < 1 Then
                    Return arrLogLines
                End If
                For Each dvTable As DataColumn In dvData.Table.Columns
                    ' Each column becomes an upper-cased placeholder holding the first row's
                    ' value. For example, column ConsignmentNo with value C123 maps
                    ' "<<CONSIGNMENTNO>>" to "C123". Two column names that differ only in case
                    ' would make Hashtable.Add throw, which ends in the catch block.
                    hTable.Add("<<" & dvTable.ColumnName.ToUpper & ">>", dvData.Item(0).Item(dvTable.ColumnName).ToString)
                Next
                sFilename = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, hTable, typConnection)
                ' This overwrites Subject on the template object itself, and the fixed
                ' placeholders below are still applied on top of it.
                typEmailTemplate.Subject = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Subject, hTable, typConnection)
            Else
                sFilename = GetFilename(sDepotCode, typDebtor, typConsignment, typEmailTemplate, typConnection)
            End If
            With typEmailLogLine
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .RefNo = typConsignment.Consignment_Number
                ' The line and its group both start as Pending, stored as the status ID.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Pending, typConnection, ReturnTypes.ID)
                ' A non-blank depot address of the template's sender email type takes priority
                ' over the template's own sender.
                If sSentAs <> "" Then
                    .Sender = sSentAs
                Else
                    .Sender = typEmailTemplate.Sender
                End If
                .CC = typEmailTemplate.CCEmail
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Subject = typEmailTemplate.Subject
                ' VB Replace is case-sensitive by default, so "<<consignmentno>>" would stay as it
                ' is. For example, "Consignment <<CONSIGNMENTNO>> for <<CUSTOMERNAME>>" with C123
                ' and ABC becomes "Consignment C123 for ABC".
                .Subject = Replace(.Subject, "<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
                .Subject = Replace(.Subject, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
                .Subject = Replace(.Subject, "<<CUSTOMERNAME>>", typDebtor.DebtorName)
                .Subject = Replace(.Subject, "<<DEPOTCODE>>", sDepotCode)
                ' TextField3 carries the attachment filename that GetMailAttachment reads back
                ' when it prints the document.
                .TextField3 = sFilename
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            End With
            ' The line is added before its addresses. The loop below changes this same object, so
            ' the returned list sees every address it adds.
            arrLogLines.Add(typEmailLogLine)

            For Each typEReceiver As cls_Email In typEmailReceivers

                ' A blank address is reported but does not stop the loop. The remaining receivers
                ' are still added.
                If typEReceiver.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_25", New String() {typDebtor.DebtorNo, typEReceiver.EmailAddress})), MsgBoxStyle.Critical)
                    Continue For
                End If
                ' Address status is looked up as a Description from the EMAILLOGDETAIL_STATUS
                ' parameters, whereas the line's own status above uses an ID.
                typEmailLogLine.AddNewAddress(typEReceiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Pending, ReturnTypes.Description, False))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return arrLogLines

    End Function

    ''' <summary>
    ''' Returns True only when the save at the end succeeds. Every early exit and every caught
    ''' exception leaves the result False.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        CreateEmail = False
        Try

            Dim typDebtor As cls_Debtor
            Dim typConsignment As cls_TMS_Consignment
            Dim arrReceiverEmails As New List(Of cls_Email)
            Dim arrEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate


            typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False, False)
            ' An ID below 1 is treated as "not found" for both the consignment and the debtor.
            If typConsignment.ID < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", New String() {typEmailLogLine.RefID})), MsgBoxStyle.Critical)
                Exit Function
            End If

            typDebtor = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True, False)
            If typDebtor.ID < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", New String() {typConsignment.ID})), MsgBoxStyle.Critical)
                Exit Function
            End If

            ' The email type selects both the template here and the receiver source below. QUOTE
            ' and QUOTE_REMINDER share the Quotation template.
            Dim enmConsignmentEmailType As EnumConsignmentEmailType = CType(typEmailLogLine.NumField1, EnumConsignmentEmailType)
            Select Case enmConsignmentEmailType
                Case EnumConsignmentEmailType.ADHOC_SENDER
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.DespatchOrder_SenderNotification, typConsignment.ID, typConnection, False, 0)
                Case EnumConsignmentEmailType.QUOTE, EnumConsignmentEmailType.QUOTE_REMINDER
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Quotation, typConsignment.ID, typConnection, False, 0)
                Case EnumConsignmentEmailType.NON_PICKUP
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.NON_PICKUP, typConsignment.ID, typConnection, False, 0)
                Case EnumConsignmentEmailType.PICKUP_SENDER
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.PICKUP_SENDER, typConsignment.ID, typConnection, False, 0)
                Case EnumConsignmentEmailType.POD
                    typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.POD, typConsignment.ID, typConnection, False, 0)
                Case Else
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "System consignment email type [" & enmConsignmentEmailType.ToString & "] is not supported.", MsgBoxStyle.Critical)
                    Exit Function
            End Select

            ' An invalid template aborts here without any further message from this method.
            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then
                Exit Function
            End If

            Select Case enmConsignmentEmailType
                Case EnumConsignmentEmailType.ADHOC_SENDER
                    Dim lDepotID As Long
                    lDepotID = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.SenderAreaID, typConnection).DepotID
                    If lDepotID < 1 Then
                        ' If the sender area has no DepotID of its own, the area's default depot
                        ' link is tried next. The numeric SenderAreaID is concatenated straight
                        ' into the filter text.
                        lDepotID = clsPickupDeliveryAreaDepot.GetPickupDeliveryAreaDepot(" WHERE PickupDeliveryAreaID = " & typConsignment.SenderAreaID & " AND IsDefault = 1", typConnection).DepotID
                    End If
                    If lDepotID < 1 Then
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Depot associated with Sender/Receiver Area cannot be found. Consignment No. [" & typConsignment.Consignment_Number & "] SenderAreaID = " & typConsignment.SenderAreaID), MsgBoxStyle.Critical)
                        Exit Function
                    End If
                    ' ADHOC_SENDER mail goes to the depot's addresses of the template's receiver
                    ' email type.
                    arrReceiverEmails = clsEmail.GetEmails(ReferenceType.Depot, lDepotID, typConnection, typEmailTemplate.ReceiverEmailTypeID)

                Case EnumConsignmentEmailType.QUOTE, EnumConsignmentEmailType.QUOTE_REMINDER, EnumConsignmentEmailType.NON_PICKUP
                    ' Quote and non-pickup mail goes to the web user who owns the consignment, and
                    ' 0 is passed instead of the template's receiver type.
                    arrReceiverEmails = clsEmail.GetEmails(ReferenceType.WebUsers, typConsignment.WebUserID, typConnection, 0)

                Case EnumConsignmentEmailType.PICKUP_SENDER, EnumConsignmentEmailType.POD
                    arrReceiverEmails = clsEmail_Common.GetDebtor_ReceiverEmail(typConsignment.DebtorID, typEmailTemplate.TemplateForID, typEmailTemplate.ReceiverEmailTypeID, typConnection)

                    ' If the debtor has no receivers for this template, the debtor profile's
                    ' default email is tried. It is dropped again when its address is empty, which
                    ' lets the count check below exit.
                    If arrReceiverEmails.Count = 0 Then
                        arrReceiverEmails.Add(clsEmail.GetDefaultEmail(ReferenceType.DebtorProfile, typConsignment.DebtorID, typConnection))
                        If arrReceiverEmails(0).EmailAddress = "" Then
                            arrReceiverEmails.RemoveAt(0)
                        End If
                    End If


            End Select

            If arrReceiverEmails.Count < 1 Then
                Exit Function
            End If

            ' The line list goes straight into the save. The save's result becomes the method's
            ' return value.
            CreateEmail = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typDebtor, arrReceiverEmails, typEmailTemplate, typEmailLogLine, typConsignment, typConnection), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Trims the template filename, fills three placeholders and appends ".pdf". For example,
    ''' "POD_&lt;&lt;CONSIGNMENTNO&gt;&gt;_&lt;&lt;DEPOTCODE&gt;&gt;" with C123 and SYD gives
    ''' "POD_C123_SYD.pdf". &lt;&lt;CUSTOMERNAME&gt;&gt; is not replaced in filenames, and an empty
    ''' template filename is reported and gives "".
    ''' </summary>
    Public Shared Function GetFilename(ByVal sDepotCode As String, ByVal typDebtor As cls_Debtor, ByVal typConsignment As cls_TMS_Consignment, ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typConnection As IConnectionVars) As String
        GetFilename = ""
        Try
            Dim sFilename As String

            sFilename = typEmailTemplate.Filename.Trim
            If sFilename = "" Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "System failed to get default filename for template [" & typEmailTemplate.TemplateName & "].", MsgBoxStyle.Critical)
                Exit Function
            End If

            sFilename = Replace(sFilename, "<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
            sFilename = Replace(sFilename, "<<CUSTOMERNO>>", typDebtor.DebtorNo)
            sFilename = Replace(sFilename, "<<DEPOTCODE>>", sDepotCode)
            sFilename = sFilename & ".pdf"
            GetFilename = sFilename
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prints the document for the line's email type into sOutputFolder under the stored filename.
    ''' It returns a one-item list when printing reports success, otherwise an empty list.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Attachment)
        GetMailAttachment = New List(Of Attachment)

        Try
            Dim bPrint As Boolean = False
            Dim sAttachmentFilename As String = ""

            With typEmailLogLines
                sAttachmentFilename = .TextField3

                ' Types not listed below leave bPrint False, so no attachment is returned.
                Select Case CType(.NumField1, EnumConsignmentEmailType)

                    Case EnumConsignmentEmailType.ADHOC_SENDER
                        bPrint = clsConsignmentPrint.PrintOnline_Pickup_RequestToPDF(.RefID, sOutputFolder, sAttachmentFilename, typConnection)
                    Case EnumConsignmentEmailType.QUOTE
                        bPrint = clsConsignmentPrintWeb.PrintConsignmentToPDF(.RefID, sOutputFolder, sAttachmentFilename, typConnection)
                    Case EnumConsignmentEmailType.QUOTE_REMINDER, EnumConsignmentEmailType.NON_PICKUP
                        bPrint = clsConsignmentPrintWeb.PrintWebQuoteToPDF(.RefID, sOutputFolder, sAttachmentFilename, typConnection)

                    Case EnumConsignmentEmailType.PICKUP_SENDER, EnumConsignmentEmailType.POD
                        ' PICKUP_SENDER and POD both print the same report item, with the
                        ' consignment ID as its criterion.
                        Dim typLANTAVIAForms As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.Schedule2013)
                        Try
                            typLANTAVIAForms.Criteria("ConsignmentID") = .RefID
                            typLANTAVIAForms.SetLegacyArguments(.RefID)
                            typLANTAVIAForms.ReportDestination = enumLANTAVIAFormsOutputDestination.Attachment
                            ' The folder and file name are joined with no separator, so
                            ' sOutputFolder must already end with a path separator. The attachment
                            ' path below relies on the same rule.
                            typLANTAVIAForms.ReportFilename = String.Concat(sOutputFolder, sAttachmentFilename)
                            typLANTAVIAForms.Print()
                        Finally
                            ' Dispose runs even when Print throws. The exception then reaches the
                            ' outer catch and no attachment is added.
                            typLANTAVIAForms.Dispose()
                        End Try
                        ' Print returns no result here, so this branch counts as successful
                        ' whenever Print does not throw.
                        bPrint = True

                End Select
            End With

            If bPrint Then
                ' The attachment is built from the file path, so the printed file must exist at
                ' that exact location.
                GetMailAttachment.Add(New Attachment(sOutputFolder & sAttachmentFilename))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    'IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' No resources are held, so the only work is marking the instance as disposed.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "

    ''' <summary>
    ''' This code added by Visual Basic to correctly implement the disposable pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        'Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Nothing remains for a finalizer to do after an explicit Dispose.
        GC.SuppressFinalize(Me)
    End Sub

#End Region


End Class
