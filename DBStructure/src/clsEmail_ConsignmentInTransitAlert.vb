' Turns a consignment-in-transit event into a saved email log line and builds the attachments for
' that email. CreateEmail loads the consignment and its debtor, then fetches and validates the
' in-transit template. It resolves receiver addresses through Get_SenderReceiver_Email and passes
' everything to GetEmailLogLines, which fills the given log line with the merged subject, body and
' filename and adds one address per receiver before the line is saved. GetMailAttachments reads
' that log line's RefID and TextField3 and, under three separate client preferences, adds a
' rendered consignment PDF, a stored third-party invoice file found by
' GetThirdPartyInvoiceFileName, and a pre-delivery or pre-pickup receipt. Errors go to the
' connection's handler instead of being thrown, so callers get False, an empty list or a partial
' list.
Imports System.IO
Imports System.Reflection
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmail_ConsignmentInTransitAlert

    Implements IDisposable
    ''' <summary>
    ''' Lets Dispose(Boolean) run its body once; the class keeps no other instance state.
    ''' </summary>
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' typEmailLogLine.RefID must be a consignment ID. Each failed lookup or validation below exits
    ''' the Try, so the function returns its default False; only a completed save can return True.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, _
                                        ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typConsignment As cls_TMS_Consignment
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            ' An ID below 1 is how a missing consignment is detected, and the error names the
            ' RefID that was asked for.
            typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False, False)
            If typConsignment.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", {CStr(typEmailLogLine.RefID)})), MsgBoxStyle.Critical)
                Exit Try
            End If

            ' The debtor is loaded only to check that it exists; an ID below 1 stops the email.
            Dim clDebtor As cls_Debtor = clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, True, False)
            If clDebtor.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", {CStr(typConsignment.DebtorID)})), MsgBoxStyle.Critical)
                Exit Try
            End If

            'if it is in the emaillogline
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Consignment_In_Transit, _
                                                                 typConsignment.ID, _
                                                                 typConnection, False, 0)
            ' A template that fails validation exits without a separate error report from this
            ' method.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

            ' The template's ReceiverEmailTypeID chooses which of the receiver's email types to
            ' load.
            typEmailReceivers = Get_SenderReceiver_Email(typConsignment, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_47", {CStr(typConsignment.ID)})), MsgBoxStyle.Critical)
                Exit Try
            End If

            ' GetEmailLogLines fills typEmailLogLine in place and returns a list that holds that
            ' same object.
            typEmailLogLines = GetEmailLogLines(typConsignment, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection)
            Return clsEmailLogLines.SaveOrUpdateEmailLogLines(typEmailLogLines, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the merge dictionary from the mail-merge row, copies template settings onto the
    ''' passed log line, adds it to the result list, then adds one address to it for each non-blank
    ''' receiver. On any exception the list holds whatever was added before the failure.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typConsignment As cls_TMS_Consignment, _
                                             ByVal typEmailReceivers As List(Of cls_Email), _
                                             ByVal typEmailTemplate As cls_EmailDocumentTemplate, _
                                             ByVal typEmailLogLine As cls_EmailLogLines, _
                                             ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)
        Try
            Dim typSender As cls_Email

            ' Returns an empty list when there are no receivers, so the save in CreateEmail gets
            ' nothing to store.
            If typEmailReceivers.Count < 1 Then Return typEmailLogLines
            Dim clhVariableDict As New Hashtable
            Dim sSenderName As String
            Dim sRecipientName As String
            sSenderName = If(String.IsNullOrWhiteSpace(typConsignment.SenderName), clsDebtor.GetDebtor(typConsignment.DebtorID, typConnection, False, False).DebtorName, typConsignment.SenderName)
            sRecipientName = If(String.IsNullOrWhiteSpace(typConsignment.ReceiverContactName), typConsignment.ReceiverName, typConsignment.ReceiverContactName)

            clhVariableDict.Clear()
            ' Only the first row is used. Each column becomes an upper-cased placeholder; for
            ' example the column "Consignment_Number" becomes the key "<<CONSIGNMENT_NUMBER>>".
            Dim MailMergeData As DataView = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection, 0)
            For Each col As DataColumn In MailMergeData.Table.Columns
                clhVariableDict.Add("<<" & col.ColumnName.ToUpper & ">>", MailMergeData(0)(col.ColumnName).ToString)
            Next
            ' Adds a second placeholder for the consignment number. Hashtable.Add throws on a
            ' duplicate key, so a merge column named ConsignmentNo, or two columns differing only
            ' in case, raises the exception caught below and leaves the returned list empty.
            clhVariableDict.Add("<<CONSIGNMENTNO>>", MailMergeData(0).Item("Consignment_Number").ToString)

            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.RefNo = CStr(typConsignment.ID)
            typEmailLogLine.Sender = typEmailTemplate.Sender
            ' Both the line status and the group status start with the ID of the "New" log status.
            typEmailLogLine.StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.ID))
            typEmailLogLine.GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.ID))
            typEmailLogLine.Subject = typEmailTemplate.Subject
            typEmailLogLine.Subject = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Subject, clhVariableDict, typConnection)
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
            typEmailLogLine.Emailbody = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Emailbody, clhVariableDict, True, typConnection)
            ' TextField3 keeps the merged attachment filename; GetMailAttachments later reads it
            ' as the consignment PDF's name.
            typEmailLogLine.TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, clhVariableDict, typConnection)

            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            ' The line is added before its addresses; because the list holds the same object,
            ' addresses added in the loop still appear in the returned list.
            typEmailLogLines.Add(typEmailLogLine)

            For Each typSender In typEmailReceivers
                ' A blank address is reported with the consignment number, and the loop moves on
                ' to the remaining receivers.
                If typSender.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_46", {typConsignment.Consignment_Number})), MsgBoxStyle.Critical)
                Else
                    ' Each address gets the NumField1 value of the "New" entry in the
                    ' EMAILLOGDETAIL_STATUS parameters as its starting detail status.
                    typEmailLogLine.AddNewAddress(typSender.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.New_, ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmailLogLines
    End Function

    ''' <summary>
    ''' Uses the receiver's addresses of the requested email type and falls back to the receiver's
    ''' default addresses only when that gives none. On an exception the list assigned so far is
    ''' returned, which starts out empty.
    ''' </summary>
    Public Shared Function Get_SenderReceiver_Email(ByVal typConsignment As cls_TMS_Consignment, _
                                                    ByVal typConnection As IConnectionVars, _
                                                    ByVal lEmailTypeID As Long) As List(Of cls_Email)
        Dim typEmails As New List(Of cls_Email)
        Try
            typEmails = clsEmail.GetEmails(ReferenceType.Consignment_Receiver, typConsignment.ReceiverID, typConnection, lEmailTypeID)
            If typEmails.Count = 0 Then typEmails = clsEmail.GetDefaultEmails(ReferenceType.Consignment_Receiver, typConsignment.ReceiverID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmails

    End Function
    ''' <summary>
    ''' Runs three sections, each gated by its own client preference set to Yes. An exception in the
    ''' outer Try returns only the attachments added before it. The third-party invoice section has
    ''' its own Try, so a failure there still lets the pre-delivery section run.
    ''' </summary>
    Public Function GetMailAttachments(ByVal typEmailLogLines As cls_EmailLogLines,
                                       ByVal typConnection As IConnectionVars) As List(Of Net.Mail.Attachment)
        Dim AttList As New List(Of System.Net.Mail.Attachment)
        Try
            Dim OK As Boolean = True
            Dim PDFFilename As String = ""
            ' The memory streams are not closed here because the returned attachments read from
            ' them when the message is sent.
            Dim msPDF As New MemoryStream
            Dim msPDF2 As New MemoryStream 'Pre predelivery
            Dim ConsignmentDocumentsPath As String = ""
            Dim sTPIDocumentID As String = ""
            Dim sTPIFileName_Reference As String = ""
            Dim sRefernce As String = ""

            ' --- 1 : Attach Consignment ---
            If clsClientPreferences.GetClientPrefDefaultID("ATTACH_CONSIGNMENT_TO_IN_TRANSIT_EMAIL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' The filename comes from the merged template Filename that GetEmailLogLines
                ' stored; an empty value falls back to "Consignment.pdf".
                PDFFilename = typEmailLogLines.TextField3
                If PDFFilename = "" Then PDFFilename = "Consignment.pdf"
                ' For example "CN123" becomes "CN123.pdf". The check ignores case, so
                ' "CN123.PDF" stays as it is.
                If PDFFilename.ToUpper.EndsWith(".PDF") = False Then PDFFilename &= ".pdf"

                Dim fConsignment As New clsLANTAVIAForms(typConnection, LANTAVIA.Enums.enumLANTAVIAFormsReportItem.TMSConsignmentDespatch)
                ' The consignment ID goes both into the report criteria and into the legacy
                ' arguments.
                fConsignment.Criteria("ConsignmentID") = typEmailLogLines.RefID
                fConsignment.SetLegacyArguments(typEmailLogLines.RefID)

                ' The report is rendered into msPDF instead of going to a printer or a file.
                fConsignment.ReportDestination = enumLANTAVIAFormsOutputDestination.Stream_OutputStream
                fConsignment.ReportStream = msPDF
                fConsignment.Print()

                If OK = True Then
                    Dim ct As New Net.Mime.ContentType("application/pdf")
                    ct.Name = PDFFilename
                    ' Rewinds the stream after printing so the attachment reads the PDF from its
                    ' first byte.
                    msPDF.Position = 0
                    Dim a As New Net.Mail.Attachment(msPDF, ct)
                    AttList.Add(a)
                Else

                End If
                fConsignment.Dispose()

                OK = True ' Reset for the next attachment
            End If

            If clsClientPreferences.GetClientPrefDefaultID("ATTACH_TPI_TO_IN_TRANSIT_EMAIL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' Fills sTPIDocumentID and sTPIFileName_Reference by reference, and returns True
                ' only when a stored document ID was found.
                If GetThirdPartyInvoiceFileName(typEmailLogLines.RefID, typConnection, sTPIDocumentID, sTPIFileName_Reference) Then
                    ConsignmentDocumentsPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.Documents, typConnection)
                    ' Makes sure there is a separator before the file name; for example "Docs" and
                    ' document ID "42" give "Docs\42". The stored file is opened under its storage
                    ' ID, not its original name.
                    If ConsignmentDocumentsPath.EndsWith("\") = False Then ConsignmentDocumentsPath &= "\"
                    Try
                        Dim DocToAttach As New FileStream(ConsignmentDocumentsPath & sTPIDocumentID,
                                                          FileMode.Open, FileAccess.Read, FileShare.Read)
                        ' When this preference is on, the attachment is named after the
                        ' consignment's CustomerReference. sRefernce keeps the stored filename so
                        ' it can be restored if the lookup gives back an empty value.
                        If clsClientPreferences.GetClientPrefDefaultID("NAME_TPI_TO_REFERENCE", typConnection) = clsYesNoVar.Yes(typConnection) Then
                            sRefernce = sTPIFileName_Reference
                            clsCommonFunctions.GetDetail(typEmailLogLines.RefID, sTPIFileName_Reference, "", Global.AdvancedTextBox.eSearchField.ID, "TMS_Consignment", "CustomerReference", "CustomerReference", False, "", typConnection.chlHandler, "")
                            If sTPIFileName_Reference = "" Then sTPIFileName_Reference = sRefernce
                            ' This check is case-sensitive, unlike the consignment PDF check;
                            ' "PO77" becomes "PO77.pdf", while "PO77.PDF" becomes "PO77.PDF.pdf".
                            If sTPIFileName_Reference.EndsWith(".pdf") = False Then sTPIFileName_Reference &= ".pdf"
                        End If
                        Dim tpct As New Net.Mime.ContentType("application/pdf")
                        tpct.Name = sTPIFileName_Reference
                        ' Starts the attachment at the beginning of the file stream.
                        DocToAttach.Position = 0
                        Dim tpa As New Net.Mail.Attachment(DocToAttach, tpct)

                        AttList.Add(tpa)
                    Catch ex As Exception
                        ' A missing or unreadable file is reported here, and the method continues
                        ' to the pre-delivery section.
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
                    End Try
                End If
            End If

            ' --- 3 : Attach Pre-delivery & Add the Instruction ---
            If clsClientPreferences.GetClientPrefDefaultID("ATTACH_PREDELIV_TO_TRANSIT_EMAIL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                ' The receipt is attached only when a pre-delivery record exists, but the
                ' instruction further down is added whenever the preference is on.
                If clsPreDeliveryConfirmation.IsExistConsignmentPreDelivery(typEmailLogLines.RefID, typConnection) Then
                    Dim typDMDetail = New cls_TMS_Consignment()
                    typDMDetail.ID = typEmailLogLines.RefID
                    ' Fills the manifest type and DirectManifestID on a consignment object that
                    ' holds only the ID.
                    clsConsignment.PopulateDirectManifestDetails(typDMDetail, typConnection)
                    ' A Pickup manifest uses the pre-pickup filename message and any other type
                    ' uses the pre-delivery one. Each falls back to a fixed name when its message
                    ' is empty.
                    If typDMDetail._ManifestLineManifestType = e_ManifestJobType.Pickup Then
                        PDFFilename = typConnection.chlHandler.GetMLMessage("PrePickupEmailFilename")
                        If PDFFilename = "" Then PDFFilename = "PrePickup.pdf"
                    Else
                        PDFFilename = typConnection.chlHandler.GetMLMessage("PreDeliveryEmailFilename")
                        If PDFFilename = "" Then PDFFilename = "PreDelivery.pdf"
                    End If
                    ' Like the invoice name, this extension check is case-sensitive.
                    If PDFFilename.EndsWith(".pdf") = False Then PDFFilename &= ".pdf"

                    Dim fPreDelivery As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.TMSConsignmentPreDeliveryConfirmationReceipt)
                    fPreDelivery.Criteria("ConsignmentID") = typEmailLogLines.RefID
                    ' The receipt report also needs the manifest found above, along with the
                    ' consignment.
                    fPreDelivery.Criteria("ManifestID") = typDMDetail._DirectManifestID
                    fPreDelivery.SetLegacyArguments(typEmailLogLines.RefID)

                    fPreDelivery.ReportDestination = enumLANTAVIAFormsOutputDestination.Stream_OutputStream
                    fPreDelivery.ReportStream = msPDF2
                    fPreDelivery.Print()

                    If OK = True Then
                        Dim ct As New Net.Mime.ContentType("application/pdf")
                        ct.Name = PDFFilename
                        ' Rewinds the second stream so the receipt attachment is read from the
                        ' start.
                        msPDF2.Position = 0
                        Dim a As New Net.Mail.Attachment(msPDF2, ct)
                        AttList.Add(a)
                    Else

                    End If
                    fPreDelivery.Dispose()
                End If

                'Add the instructions to the Consignment
                Dim sComment As String = typConnection.chlHandler.GetMLMessage("Consignment_PreDeliveryInstruction", {Now.ToString("dd/MM/yy hh:mm tt")})
                ' The instruction is stamped with the current time as a two-digit day/month/year
                ' and 12-hour time with AM/PM. Each call with this preference on adds another
                ' instruction.
                clsConsignment.AddToConsignmentInstructions(typEmailLogLines.RefID, sComment, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return AttList
    End Function

    ''' <summary>
    ''' Get File Name & Document ID associated with the Consignment Customer Order ( Third Party Invoice )
    ''' </summary>
    ''' <param name="lConsignmentID"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="sTPIDocumentID"></param>
    ''' <param name="sTPIFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetThirdPartyInvoiceFileName(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, ByRef sTPIDocumentID As String, ByRef sTPIFileName As String) As Boolean
        ' Joins the consignment to its customer order, then to documents stored against that order
        ' under the CUSTOMER_ORDER reference type.
        Dim ds As DataSet
        Dim sSQL As String = ""
        Dim bReturn As Boolean

        Try
            sSQL = ""
            sSQL += " SELECT "
            sSQL += vbTab & "  DOC.ID AS DocStorageID "
            sSQL += vbTab & ", DOC.Filename "
            sSQL += " FROM TMS_Consignment " & vbCrLf
            sSQL += " INNER JOIN CustomerOrder ON CustomerOrder.ID = TMS_Consignment.CustomerOrderID " & vbCrLf
            ' The LEFT JOIN still returns a row when the customer order has no stored document,
            ' with an empty DocStorageID and Filename, so the function returns False. No customer
            ' order means no row and False. With several documents only the first row is used, and
            ' there is no ORDER BY.
            sSQL += " LEFT JOIN DocumentStorage DOC ON DOC.ReferenceID = CustomerOrder.ID AND Doc.ReferenceTypeID = (SELECT ID FROM Param WHERE Param = 'DOC_STORAGE_REF_TYPE' AND Param.Code = 'CUSTOMER_ORDER' )" & vbCrLf
            ' lConsignmentID is a Long, so it goes into the SQL as a plain number.
            sSQL += " WHERE TMS_Consignment.ID = " & lConsignmentID

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty has three outcomes: False_ means rows came back, Error_ means the
            ' query failed, and any other value means no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    sTPIFileName = ds.Tables(0).Rows(0).Item("FileName").ToString()
                    sTPIDocumentID = ds.Tables(0).Rows(0).Item("DocStorageID").ToString()
                    ' Both outputs are written from the first row even when the function returns
                    ' False; True needs a non-empty storage ID.
                    bReturn = (sTPIDocumentID <> "")
                Case LANTAVIA.Enums.TrueFalseErrorType.Error_
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    bReturn = False
                Case Else
                    bReturn = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any exception leaves the outputs as they were when it happened and returns False.
            bReturn = False
        End Try

        Return bReturn
    End Function

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' The disposing branch is empty, so a call only records that disposal took place.
        If Me.disposedValue = False Then
            If disposing Then
            End If
        End If
        ' Set after the check, so later calls do nothing further.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the garbage collector not to run a finalizer for this object once it has been
        ' disposed.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
