' Builds and saves the queued e-mail that tells a consignment's sender about a pickup in transit,
' and later renders the PDF attachments for it. CreateEmail loads the consignment and checks its
' debtor, template and receivers. It then hands the caller's log line to GetEmailLogLines, which
' fills that line from the template, merge tokens and recipient addresses before it is saved.
' GetMailAttachments is called separately with that line. It reads RefID as the consignment ID and
' TextField3 as the attachment name set during creation, and a client preference can add a second
' PDF and a consignment instruction.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Net.Mail
Imports DBStructure.Data
Imports System.Collections.Concurrent
Imports DBStructure.String.Utils
Imports System.IO

''' <summary>
''' CreateEmail and the list builders are Shared; only GetMailAttachments needs an instance, and an
''' instance holds nothing but the dispose flag.
''' </summary>
Public Class clsEmail_ConsignPickupInTransitAlert
    Implements IDisposable

#Region "Public Methods"
    ''' <summary>
    ''' Returns True only when every check passes and the save reports success. Any failed check
    ''' leaves the Try early with blnResult still False, and exceptions are logged rather than
    ''' raised.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try
            Dim typConsignment As cls_TMS_Consignment
            Dim typEmail_Receivers As List(Of cls_Email)
            Dim typEmailTemplate As cls_EmailDocumentTemplate = New cls_EmailDocumentTemplate
            typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False)
            ' An ID below 1 means no consignment matched typEmailLogLine.RefID, so nothing else
            ' can be looked up.
            If typConsignment.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", CType(typEmailLogLine.RefID, String))), vbCritical)
                Exit Try
            End If

            If clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True).ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", CType(typConsignment.DebtorID, String))), vbCritical)
                Exit Try
            End If

            ' The template is fetched for this consignment, and its ReceiverEmailTypeID then
            ' decides which of the sender's addresses are used.
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(39, typConsignment.ID, typConnection)
            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then
                Exit Try
            End If
            typEmail_Receivers = Get_Receiver_Email(typConsignment, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            ' An empty receiver list is logged with the consignment number and sender name, and
            ' nothing is saved.
            If typEmail_Receivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.GetMLMessage("EmailTemplate_51", typConsignment.Consignment_Number, typConsignment.SenderName), vbCritical)
                Exit Try
            End If
            ' The log lines are built and saved in one step, so the function's result is whatever
            ' the save returns.
            blnResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typConsignment, typEmail_Receivers, typEmailTemplate, typEmailLogLine, typConnection), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return blnResult
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Fills the caller's log line in place and returns it as a one-item list. If there are no
    ''' receivers, or any step throws, the list may come back empty.
    ''' </summary>
    Private Shared Function GetEmailLogLines(typConsignment As cls_TMS_Consignment, typEmailReceivers As List(Of cls_Email), typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, _
                                             typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Dim blnResult As Boolean = False
        Dim strMailmergeValue As String
        Dim strCnno As String = ""
        Dim strDebtorName As String
        Try
            If typEmailReceivers.Count < 1 Then
                Exit Try
            End If
            Dim typConCol As DataView
            Dim ht As Hashtable = New Hashtable()
            If String.IsNullOrWhiteSpace(typConsignment.SenderName) Then
                strMailmergeValue = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection).DebtorName
            End If
            ht.Clear()
            ' Each column of the first mail-merge row becomes an upper-cased token, so a column
            ' Consignment_Number holding C123 yields "<<CONSIGNMENT_NUMBER>>" = "C123". A view
            ' with no rows throws here and the method returns an empty list.
            typConCol = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection)
            For Each con As DataColumn In typConCol.Table.Columns
                ht.Add("<<" & con.ColumnName.ToUpper & ">>", typConCol(0)(con.ColumnName).ToString)
            Next
            ' Hashtable.Add throws on a duplicate key, so a merge column that upper-cases to
            ' CONSIGNMENTNO would end the method here, before the line is added to the list.
            ht.Add("<<CONSIGNMENTNO>>", typConCol(0)("Consignment_Number").ToString)

            ' The template's routing fields overwrite those on the object the caller passed in, so
            ' CreateEmail's argument is changed as well.
            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.RefNo = typConsignment.ID
            typEmailLogLine.Sender = typEmailTemplate.Sender
            typEmailLogLine.StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Waiting, typConnection, ReturnTypes.ID)
            typEmailLogLine.GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Waiting, typConnection, ReturnTypes.ID)
            typEmailLogLine.Subject = typEmailTemplate.Subject
            typEmailLogLine.Subject = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Subject, ht, typConnection)
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
            typEmailLogLine.Emailbody = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Emailbody, ht, True, typConnection)
            ' The merged template filename is kept in TextField3, which GetMailAttachments later
            ' reads as the name of the consignment PDF.
            typEmailLogLine.TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, ht, typConnection)
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            ' The line is added before its addresses because the list holds the same object, so
            ' addresses added below still appear in what is saved.
            typEmailLogLines.Add(typEmailLogLine)
            For Each Reciver As cls_Email In typEmailReceivers
                ' A blank address is logged and skipped, while the line itself is still kept even
                ' if every address was blank.
                If (Reciver.EmailAddress.Trim = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_46", typConsignment.Consignment_Number)), vbCritical)
                Else
                    typEmailLogLine.AddNewAddress(Reciver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Waiting, ReturnTypes.Code))
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typEmailLogLines
    End Function

    ''' <summary>
    ''' Looks up the consignment sender's addresses of the given type and falls back to that
    ''' sender's default addresses only when none of that type exist.
    ''' </summary>
    Public Shared Function Get_Receiver_Email(typConsignment As cls_TMS_Consignment, typConnection As IConnectionVars, lEmailTypeID As Long) As List(Of cls_Email)
        Dim typEmails As New List(Of cls_Email)
        Try
            typEmails = clsEmail.GetEmails(ReferenceType.rtSenderReceiver, typConsignment.SenderID, typConnection, lEmailTypeID)
            If typEmails.Count = 0 Then
                typEmails = clsEmail.GetDefaultEmails(ReferenceType.rtSenderReceiver, typConsignment.SenderID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typEmails
    End Function

    ''' <summary>
    ''' Renders the consignment note, and optionally a pre-delivery or pre-pickup form, into memory
    ''' streams and wraps each one as a PDF attachment. The streams stay open because each
    ''' Attachment reads its stream later.
    ''' </summary>
    Public Function GetMailAttachments(typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Attachment)
        Dim arrAttachments As New List(Of Attachment)
        Dim logicalFormManager As clsLANTAVIAForms = Nothing
        Dim PreDeliverFormManager As clsLANTAVIAForms = Nothing
        Try
            Dim blnresult As Boolean = True    ' default to true, because from this point, I'm checking for fail
            Dim strAttachmentFileName As String = ""
            Dim ms As New MemoryStream
            Dim typLANTAVIAFormsEmailDefaults As cls_LANTAVIAFormsEmailDefaults
            Dim msPreDelivery As New MemoryStream
            strAttachmentFileName = typEmailLogLines.TextField3
            ' An empty stored filename falls back to a fixed name. The suffix check ignores
            ' case, so "Note" becomes "Note.pdf" and "Note.PDF" stays as it is.
            If strAttachmentFileName = "" Then
                strAttachmentFileName = "Consignment.pdf"
            End If
            If Not strAttachmentFileName.ToUpper.EndsWith(".PDF") Then
                strAttachmentFileName = strAttachmentFileName & ".pdf"
            End If
            ' The report is printed to the memory stream rather than to a device, keyed by the
            ' consignment ID taken from RefID.
            logicalFormManager = New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.ConsignmentNote)
            logicalFormManager.Criteria("ConsignmentID") = typEmailLogLines.RefID
            logicalFormManager.SetLegacyArguments(typEmailLogLines.RefID)
            logicalFormManager.ReportDestination = enumLANTAVIAFormsOutputDestination.Stream
            logicalFormManager.ReportStream = ms
            logicalFormManager.Print()


            If blnresult Then
                Dim ct As New System.Net.Mime.ContentType("application/pdf")
                Dim attach As Attachment
                ct.Name = strAttachmentFileName
                ' The stream is rewound after printing so the attachment reads the PDF from its
                ' first byte.
                ms.Position = 0
                attach = New Attachment(ms, ct)
                arrAttachments.Add(attach)
            End If
            '*AddPreDelivery
            If clsClientPreferences.GetClientPrefDefaultID("ATTACH_PREDELIV_TO_TRANSIT_EMAIL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                If clsPreDeliveryConfirmation.IsExistConsignmentPreDelivery(typEmailLogLines.RefID, typConnection) Then
                    Dim typConsignment As New cls_TMS_Consignment
                    typConsignment.ID = typEmailLogLines.RefID
                    clsConsignment.PopulateDirectManifestDetails(typConsignment, typConnection)
                    ' A pickup manifest gets the pre-pickup filename; any other manifest type gets
                    ' the pre-delivery one. In both cases an empty multilingual message falls back
                    ' to a fixed name.
                    If typConsignment._ManifestLineManifestType = e_ManifestJobType.jtPickup Then
                        strAttachmentFileName = typConnection.chlHandler.GetMLMessage("PrePickupEmailFilename")
                        If strAttachmentFileName = "" Then
                            strAttachmentFileName = "PrePickup.pdf"
                        End If
                    Else
                        strAttachmentFileName = typConnection.chlHandler.GetMLMessage("PreDeliveryEmailFilename")
                        If strAttachmentFileName = "" Then
                            strAttachmentFileName = "PreDelivery.pdf"
                        End If
                    End If
                    ' Unlike the check on the first attachment, this one is case-sensitive, so a
                    ' name ending ".PDF" becomes "X.PDF.pdf".
                    If Not strAttachmentFileName.EndsWith(".pdf") Then
                        strAttachmentFileName = strAttachmentFileName & ".pdf"
                    End If
                    PreDeliverFormManager = New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.PreDeliveryConfirmation)
                    PreDeliverFormManager.Criteria("ConsignmentID") = typEmailLogLines.RefID
                    PreDeliverFormManager.Criteria("ManifestID") = typConsignment._DirectManifestID
                    PreDeliverFormManager.SetLegacyArguments(typEmailLogLines.RefID)
                    PreDeliverFormManager.ReportDestination = enumLANTAVIAFormsOutputDestination.Stream
                    PreDeliverFormManager.ReportStream = msPreDelivery
                    PreDeliverFormManager.Print()

                    Dim preDeliverydCt As New System.Net.Mime.ContentType("application/pdf")
                    Dim attach As Attachment
                    preDeliverydCt.Name = strAttachmentFileName
                    msPreDelivery.Position = 0
                    attach = New Attachment(msPreDelivery, preDeliverydCt)
                    arrAttachments.Add(attach)
                End If
                ' The instruction is stamped with the current time. If the multilingual text is
                ' empty, the fallback text is passed the same timestamp for its %V1% placeholder.
                Dim strInstruction As String = typConnection.chlHandler.GetMLMessage("Consignment_PickupIntransitInstruction", Now.ToString("dd/MM/yy hh:mm tt"))
                If strInstruction = "" Then
                    strInstruction = clsCommonFunctions.DoReplacements("%V1% InTransit docs emailed", typConnection, Now.ToString("dd/MM/yy hh:mm tt"))
                End If
                ' This runs whenever the preference is on, including when no pre-delivery record
                ' existed and no second attachment was added.
                clsConsignment.AddToConsignmentInstructions(typEmailLogLines.RefID, strInstruction, typConnection)
            End If
            blnresult = True    ' default to true, because from this point, I'm checking for fail

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally
            ' Only the form managers are disposed; the memory streams belong to the returned
            ' attachments. An exception part-way returns the attachments already added.
            If PreDeliverFormManager IsNot Nothing Then PreDeliverFormManager.Dispose()
            If logicalFormManager IsNot Nothing Then logicalFormManager.Dispose()
        End Try
        Return arrAttachments
    End Function

#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' No unmanaged resources are held, so the flag is the only state the dispose pattern changes.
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

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
