' Builds the consignment proof-of-delivery email and gathers its attachments. CreateEmail loads
' the consignment, its debtor, the ConsignmentPOD template and the debtor's receivers, and stops
' at the first missing piece. It then has GetEmailLogLines fill one log line with
' placeholder-replaced subject, body and attachment name before saving it. GetMailAttachment later
' turns a log line's RefID and TextField3 into files in an output folder: the stored POD image
' (read from disk or fetched from the server's document API), a generated POD report PDF and,
' optionally, consignment photos. GetPODInvoiceAttachments runs GetMailAttachment once for each
' distinct consignment on an invoice, and errors are reported through the connection's handler
' instead of being thrown.
Imports System.Net.Http
Imports System.Net.Mail
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports Newtonsoft.Json
Imports LANTAVIA.Entities
Imports System.IO
Imports LANTAVIA.Enums
Public Class clsEmail_ConsignmentPOD
    Implements IDisposable

    ''' <summary>
    ''' Only Dispose(Boolean) writes this flag; the working methods are all Shared and never consult
    ''' it.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls
    ''' <summary>
    ''' One APIHelper shared by every call; GetMailAttachment uses it only when a server interface
    ''' is present, to fetch the POD image over HTTP.
    ''' </summary>
    Private Shared gcmlAPIHelper As New APIHelper


    ''' <summary>
    ''' Returns the value from SaveOrUpdateEmailLogLines. Every early exit below, and any exception
    ''' caught before the save completes, yields False, so False alone does not tell a failed lookup
    ''' from a failed save.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim bERROR As Boolean = False
        Try
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            Dim ConsignDetail As cls_TMS_Consignment
            Dim typEmailReceivers As List(Of cls_Email)
            Dim typEmailDocumentTemplate As New cls_EmailDocumentTemplate

            ' RefID of the incoming log line is used as the consignment ID; an ID below 1 is
            ' treated as not found and ends the method after message EmailTemplate_23 is reported.
            ConsignDetail = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection, False, False)
            If ConsignDetail.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", typEmailLogLine.RefID)), vbCritical)
                Exit Function
            End If
            ' The debtor is resolved from the consignment, so the consignment must load first; its
            ' DebtorNo is needed later for error messages and the <<CUSTOMERNO>> placeholder.
            Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(ConsignDetail.DebtorID, typConnection, True, False)
            If typDebtor.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_16", ConsignDetail.DebtorID)), vbCritical)
                Exit Function
            End If

            ' The template is chosen by email type ConsignmentPOD with the consignment ID as
            ' context; ValidateEmailTemplate does its own reporting, so a failed check just exits.
            typEmailDocumentTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.ConsignmentPOD, ConsignDetail.ID, typConnection, False, 0)

            If Not clsEmailTemplate.ValidateEmailTemplate(typEmailDocumentTemplate, typConnection) Then
                Exit Function
            End If

            ' Receivers depend on the debtor and on the template's TemplateForID and
            ' ReceiverEmailTypeID; an empty list means nobody to send to and is reported with the
            ' debtor number.
            typEmailReceivers = clsEmail_Common.GetDebtor_ReceiverEmail(ConsignDetail.DebtorID, typEmailDocumentTemplate.TemplateForID, typEmailDocumentTemplate.ReceiverEmailTypeID, typConnection)

            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_21", typDebtor.DebtorNo)), vbCritical)
                Exit Function
            End If

            'Prepare data for email log line data
            bERROR = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typEmailReceivers, typEmailDocumentTemplate, typEmailLogLine, ConsignDetail, typDebtor, typConnection), typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bERROR
    End Function

    ''' <summary>
    ''' Prepare the email log line data for the consignment POD email
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConsignment As cls_TMS_Consignment,
                            ByVal typDebtor As cls_Debtor, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)

        ' Holds at most one entry, the caller's filled log line. It stays empty when there are no
        ' receivers or when an exception happens before the line is added.
        Dim typEmailLogLines As New List(Of cls_EmailLogLines)

        'Prepare data for email log line data
        Try
            If typEmailReceivers.Count < 1 Then Return typEmailLogLines
            ' One placeholder table serves subject, body and filename; keys keep their << >>
            ' delimiters and values are the raw consignment and debtor fields.
            Dim htVariables As New Hashtable

            htVariables.Clear()
            htVariables.Add("<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
            htVariables.Add("<<CONSIGNMENTREF>>", typConsignment.Consignment_Reference)
            htVariables.Add("<<CUSTOMERREF>>", typConsignment.CustomerReference)
            htVariables.Add("<<CUSTOMERNO>>", typDebtor.DebtorNo)
            htVariables.Add("<<CUSTOMERNAME>>", typDebtor.DebtorName)

            'Add common details to the Email Log Line
            typEmailLogLine.Sender = typEmailTemplate.Sender

            typEmailLogLine.CC = typEmailTemplate.CCEmail
            typEmailLogLine.BCC = typEmailTemplate.BCCEmail
            typEmailLogLine.ReplyTo = typEmailTemplate.ReplyTo
            typEmailLogLine.RefNo = typConsignment.Consignment_Number


            ' Line and group status both start at the ImportedSuccessfully status ID, looked up by
            ' enum through clsEmailLogLineStatusVar.
            typEmailLogLine.StatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.ImportedSuccessfully, typConnection, ReturnTypes.ID))
            typEmailLogLine.GroupStatusID = CLng(clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.ImportedSuccessfully, typConnection, ReturnTypes.ID))
            typEmailLogLine.Subject = typEmailTemplate.Subject
            typEmailLogLine.Subject = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Subject, htVariables, typConnection)
            typEmailLogLine.Emailbody = typEmailTemplate._TemplateContent_HTML.ToString()
            ' The body comes from the template's HTML content and, unlike subject and filename, is
            ' replaced through the overload that takes an extra True argument.
            typEmailLogLine.Emailbody = clsEmail_Common.ReplaceHashValues(typEmailLogLine.Emailbody, htVariables, True, typConnection)
            ' TextField3 stores the attachment filename after replacement, e.g.
            ' "POD_<<CONSIGNMENTNO>>" for consignment number 5001 becomes "POD_5001";
            ' GetMailAttachment reads it back as the name for the saved POD image.
            typEmailLogLine.TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htVariables, typConnection)
            typEmailLogLine.SendAsOneEmail = typEmailTemplate.SendAsOneEmail

            ' The line is added before the receiver loop, so it is returned even when every
            ' receiver is skipped for a blank address and it ends up with no addresses.
            typEmailLogLines.Add(typEmailLogLine)
            For Each receiver In typEmailReceivers
                If receiver.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_25", typDebtor.DebtorNo, receiver.EmailAddress)), vbCritical)
                    Continue For
                End If
                ' Each valid receiver becomes an address on the same log line. Its status is
                ' NumField1 of the EMAILLOGDETAIL_STATUS parameter for ImportedSuccessfully, a
                ' separate lookup from the header status IDs above.
                typEmailLogLine.AddNewAddress(receiver.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.ImportedSuccessfully, ReturnTypes.NumField1, False))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typEmailLogLines

    End Function


    ''' <summary>
    ''' sOutputFolder is joined to file names by plain concatenation, so it must already end with a
    ''' path separator. The returned list holds the POD image, then the generated POD report, then
    ''' any photos, each one only if it was produced.
    ''' </summary>
    Public Shared Function GetMailAttachment(ByVal sOutputFolder As String, ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Attachment)

        Dim bIsRunningLocal As Boolean = False
        Dim sFilenamePOD As String = ""
        Dim typMailAttachments As New List(Of Attachment)
        Dim typPOD As New cls_POD
        Dim typFileStruct As New cls_FileStructure
        Try

            ' No server interface means this process reads the POD image location itself;
            ' otherwise the image is requested from the server's DocumentStorage API.
            If typConnection.chlHandler.ServerInterface Is Nothing Then
                bIsRunningLocal = True
            End If

            With typEmailLogLines

                ' The POD record is keyed by the consignment ID in RefID; its PODID also serves
                ' below as a fallback for deciding whether a report is printed.
                typPOD = clsPOD.GetPODDetail(typEmailLogLines.RefID, typConnection, False)

                'attach POD to the mail
                If typPOD.PODImageFilename.Trim <> "" Then
                    sFilenamePOD = typEmailLogLines.TextField3

                    ' Only a backslash triggers stripping, so a name containing forward slashes is
                    ' used as given.
                    If sFilenamePOD.Contains("\") Then
                        sFilenamePOD = Path.GetFileName(sFilenamePOD)
                    End If
                    ' A name without ".pdf" gets it appended, e.g. "Delivery" becomes
                    ' "Delivery.pdf" and "ab" becomes "ab.pdf". The test ignores case, so
                    ' "X.PDF" stays as it is.
                    If Len(sFilenamePOD) > 4 Then
                        If UCase(Right(sFilenamePOD, 4)) <> ".PDF" Then
                            sFilenamePOD &= ".pdf"
                        End If
                    Else
                        sFilenamePOD &= ".pdf"
                    End If

                    Dim fstream1 As FileStream = Nothing
                    Try


                        ' The image folder comes from the POD_IMAGE_LOCATION parameter and gets a
                        ' trailing backslash when missing; an empty value stays empty, so
                        ' PODImageFilename is then used as a path on its own.
                        Dim sFolder As String = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", SearchParam_SortByTypes.OrderCodeNParamValue, "Default").TextField1
                        If sFolder <> "" Then
                            If Right(sFolder, 1) <> "\" Then
                                sFolder &= "\"
                            End If
                        End If

                        ' The output file is created before the image is fetched, so when the
                        ' image is missing a zero-length file stays in the output folder but is
                        ' not attached.
                        fstream1 = New FileStream(sOutputFolder & sFilenamePOD, FileMode.Create)
                        Dim binaryWriter1 As New BinaryWriter(fstream1)


                        'server-side
                        If bIsRunningLocal Then
                            typFileStruct = GetFile(sFolder & typPOD.PODImageFilename, typConnection)
                        Else 'client-side 
                            Dim requestUri As String = String.Format("http://{0}:{1}/api/DocumentStorage/GetFile", sysInfo.ServerIP, sysInfo.ServerPortNo)
                            Dim glpResponse As HttpResponseMessage = gcmlAPIHelper.GetFile(requestUri, sFolder & typPOD.PODImageFilename)
                            If glpResponse.IsSuccessStatusCode Then
                                ' A non-success status leaves typFileStruct as the empty structure
                                ' created at the top, which the check below treats as not found.
                                typFileStruct = JsonConvert.DeserializeObject(Of cls_FileStructure)(glpResponse.Content.ReadAsStringAsync.Result)
                            End If
                        End If

                        ' VB string comparison treats Nothing as equal to "", so an unset Filename
                        ' also counts as not found. Exit Try jumps to the Finally, and no
                        ' attachment is added for this image.
                        If typFileStruct Is Nothing OrElse typFileStruct.Filename = "" Then
                            binaryWriter1.Close()
                            typConnection.chlHandler.MLMsg_Handler("FileNotFoundOnServer", MsgBoxStyle.Exclamation, typPOD.PODImageFilename)
                            Exit Try
                        ElseIf typFileStruct.FileContent Is Nothing Then
                            binaryWriter1.Close()
                            typConnection.chlHandler.MLMsg_Handler("FileEmpty", MsgBoxStyle.Exclamation)
                            Exit Try
                        End If

                        binaryWriter1.Write(typFileStruct.FileContent)

                        binaryWriter1.Close()
                        fstream1.Close()

                        typMailAttachments.Add(New Attachment(sOutputFolder & sFilenamePOD))
                    Catch ex As Exception
                    Finally
                        ' The Catch above swallows any failure in this block without a report, and
                        ' this Finally closes the stream whether or not the writer already did, so
                        ' the report and photo steps still run.
                        If fstream1 IsNot Nothing Then fstream1.Close()
                    End Try

                End If

            End With

            'attach ConsignMeant POD note of all the existing PODs (from CN Items table)
            Dim PODIDList As List(Of Long) = clsCNItemLine.GetPODList(typEmailLogLines.RefID, typConnection)
            ' The header POD ID is used only when no item line has a POD. The IDs are never passed
            ' to the report: the list only decides whether one is printed, and the report is
            ' filtered by ConsignmentID alone.
            If typPOD.PODID > 0 And PODIDList.Count = 0 Then
                PODIDList.Add(typPOD.PODID)
            End If

            If PODIDList.Count > 0 Then
                ' The name is built from the consignment ID and a yyyyMMdd-HHmmss timestamp, so
                ' two calls for the same consignment within one second write the same file.
                sFilenamePOD = "ConsignmentPOD_" & typEmailLogLines.RefID.ToString & "_" & DateAndTime.Now.ToString("yyyyMMdd-HHmmss") & ".pdf"

                Dim _clsLANTAVIAForms As clsLANTAVIAForms = New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.POD)
                _clsLANTAVIAForms.Criteria.Item("ConsignmentID") = typEmailLogLines.RefID

                _clsLANTAVIAForms.ReportDestination = enumLANTAVIAFormsOutputDestination.PDF
                _clsLANTAVIAForms.ReportFilename = sOutputFolder & sFilenamePOD

                ' Print writes the PDF to ReportFilename because ReportDestination is PDF, so it
                ' must run before the Attachment is built from that path.
                _clsLANTAVIAForms.Print()
                _clsLANTAVIAForms.Dispose()


                typMailAttachments.Add(New Attachment(sOutputFolder & sFilenamePOD))
            End If

            ' Photos are included only when the EMAIL_PHOTOS_WITH_POD client preference equals the
            ' Yes value.
            If clsClientPreferences.GetClientPrefDefaultID("EMAIL_PHOTOS_WITH_POD", typConnection) = clsYesNoVar.Yes(typConnection) Then
                Dim ConsignPhotos As List(Of cls_TMS_ConsignmentPhotos) = clsConsignmentPhotos.GetConsignmentPhotos("WHERE ConsignmentID = " & typEmailLogLines.RefID, typConnection)

                Dim typFileStruct1 As New cls_FileStructure

                For Each phot As cls_TMS_ConsignmentPhotos In ConsignPhotos
                    ' Photos are always read through GetFile on the local file system, even when
                    ' the POD image above came from the server; files that give no content are
                    ' skipped.
                    typFileStruct1 = GetFile(phot.FileName, typConnection)
                    If typFileStruct1.FileContent Is Nothing Then Continue For
                    Dim sCurrFilename As String = Path.GetFileName(phot.FileName)
                    ' Each photo is saved under its bare file name, so photos that share a name in
                    ' different folders map to the same output path.
                    Dim fstream1 As New FileStream(sOutputFolder & sCurrFilename, FileMode.Create)
                    Dim binaryWriter1 As New BinaryWriter(fstream1)
                    Try
                        binaryWriter1.Write(typFileStruct1.FileContent)
                    Finally
                        binaryWriter1.Close()
                        fstream1.Close()
                    End Try
                    typMailAttachments.Add(New Attachment(sOutputFolder & sCurrFilename))
                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typMailAttachments
    End Function

    ''' <summary>
    ''' Reads the whole file into memory. A blank path or a file that does not exist returns a new,
    ''' unfilled structure, which callers detect by an empty Filename or a Nothing FileContent.
    ''' </summary>
    Public Shared Function GetFile(sFullPathFileName As String, typConnection As IConnectionVars) As cls_FileStructure
        Dim oFileStruct As New cls_FileStructure
        Try
            If sFullPathFileName = "" Then Return oFileStruct

            If System.IO.File.Exists(sFullPathFileName) Then
                With oFileStruct
                    Dim obinaryReader As New FileStream(sFullPathFileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Dim breader As New BinaryReader(obinaryReader)
                    ' VB array bounds are inclusive, so Length - 1 gives exactly Length bytes. A
                    ' zero-length file yields an empty array rather than Nothing, and so passes
                    ' the FileContent Is Nothing checks.
                    Dim bytebuffer(obinaryReader.Length - 1) As Byte
                    breader.Read(bytebuffer, 0, obinaryReader.Length)
                    breader.Close()
                    obinaryReader.Close()

                    .FileContent = bytebuffer
                    .Filename = System.IO.Path.GetFileName(sFullPathFileName)
                    .DirectoryFullPath = System.IO.Path.GetDirectoryName(sFullPathFileName)
                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return oFileStruct
    End Function

    ''' <summary>
    ''' Appends to the caller's typAttachments list and returns that same list; on an empty result
    ''' set or a database error it is returned unchanged.
    ''' </summary>
    Public Shared Function GetPODInvoiceAttachments(ByVal lInvoiceID As Long, ByVal sOutputFolder As String, ByVal typAttachments As List(Of Attachment), ByVal typConnection As IConnectionVars, ByVal eMyInvoiceRunType As Integer) As List(Of Attachment)

        Try
            Dim sQuery As String = ""
            Dim dsCPD As DataSet

            Dim sConsignNo As String = ""
            Dim sSavePOD As String = ""

            Dim typEmailLogLine As New cls_EmailLogLines
            Dim sOldCSVLOB As String = ""

            Dim sFolder As String = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", SearchParam_SortByTypes.OrderCodeNParamValue, "Default").TextField1
            If sFolder <> "" Then
                If Right(sFolder, 1) <> "\" Then
                    sFolder &= "\"
                End If
            End If

            Dim bIsRunningLocal As Boolean = False
            If typConnection.chlHandler.ServerInterface Is Nothing Then
                bIsRunningLocal = True
            End If

            ' Consignments qualify when they have a stored POD image name or a PODID, matching the
            ' two sources GetMailAttachment can attach.
            sQuery = "SELECT CNH.PODImageFilename, CNH.Consignment_Number , CNH.ID as ConsignmentID "
            sQuery &= " FROM TMS_Consignment as CNH "
            sQuery &= " WHERE CNH.InvoiceID = " & lInvoiceID
            sQuery &= " AND (datalength(CNH.PODImageFilename) > 0 OR PODID > 0) "
            sQuery &= " order by Consignment_Number "

            ' For accrual runs the invoice reaches consignments through the sales order in the
            ' header's numfield1 and that order's lines, so one consignment can appear once for
            ' each sales order line.
            If eMyInvoiceRunType = eInvoiceRunType.Accrual Then
                sQuery = "SELECT CNH.PODImageFilename, CNH.Consignment_Number, CNH.ID AS ConsignmentID FROM FMS_InvoiceHeader as IVH "
                sQuery &= " join SalesOrderLine SOL on SOL.SalesOrderID =  IVH.numfield1"
                sQuery &= " join TMS_Consignment CNH on CNH.ID = SOL.ConsignmentID "
                sQuery &= " WHERE IVH.ID = " & lInvoiceID
                sQuery &= " AND (datalength(CNH.PODImageFilename) > 0 OR PODID > 0) "
                sQuery &= " order by Consignment_Number "
            End If

            dsCPD = typConnection.dbcConnector.GetDataSet(sQuery)

            With typConnection.dbcConnector

                ' DatasetIsEmpty returns a three-way value; an error is reported and then cleared
                ' on the connector so it does not carry over to later calls.
                Select Case .DatasetIsEmpty(dsCPD)
                    Case TrueFalseErrorType.[True]
                        Return typAttachments
                    Case TrueFalseErrorType.[Error]
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                        .ClearErrorException()
                        Return typAttachments
                    Case Else
                End Select

            End With

            ' Ordering by consignment number puts repeats next to each other, so comparing with
            ' the previous number processes each consignment once.
            For Each row As DataRow In dsCPD.Tables(0).Rows
                If sConsignNo <> row("Consignment_Number").ToString.Trim Then

                    sConsignNo = row("Consignment_Number").ToString.Trim
                    ' One log line object is reused for every consignment, with only RefID and
                    ' TextField3 set. Here TextField3 holds the stored image filename, which
                    ' GetMailAttachment reduces to a bare name with .pdf appended.
                    typEmailLogLine.RefID = row("ConsignmentID")
                    typEmailLogLine.TextField3 = row("PODImageFilename").ToString.Trim

                    typAttachments.AddRange(GetMailAttachment(sOutputFolder, typEmailLogLine, typConnection))

                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typAttachments

    End Function

    ''' <summary>
    ''' No resources are held, so disposing only sets the flag; the disposing argument is not used.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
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
End Class
