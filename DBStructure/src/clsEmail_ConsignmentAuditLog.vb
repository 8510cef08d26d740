' Queues consignment audit log emails and renders their attachment. CreateEmail loads the template
' for the log line's RefID and finds a barcode scan log row whose ManifestQueueID equals that
' RefID. It takes that row's depot, collects the depot's receiver addresses and saves the log line
' that GetEmailLogLines fills in. GetMailAttachment later renders that RefID either as a CSV
' through the MELNEREX report export or as a PDF through the LANTAVIA forms printer, writing into
' a memory stream that becomes a mail attachment. Each public method catches its own exceptions
' and reports them through the connection's handler, so callers see False or an empty list instead
' of an exception.
Imports LANTAVIA.Enums

Public Class clsEmail_ConsignmentAuditLog
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when SaveOrUpdateEmailLogLines reports success. Every Exit Function below
    ''' leaves the implicit return value at False, so nothing is saved on those paths.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines,
                                       ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim typList As New List(Of LANTAVIA.Entities.cls_EmailLogLines)
            Dim typBarcodeScanLogs As LANTAVIA.Entities.cls_BarcodeScanLog
            Dim typEmailReceivers As List(Of LANTAVIA.Entities.cls_Email)
            Dim typEmailTemplate As New LANTAVIA.Entities.cls_EmailDocumentTemplate
            Dim lDepotID As Long = 0
            Dim sSQL As String = ""
            Dim lScanLogID As Long
            Dim sRefNo As String = ""

            '1. Get the email template
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(LANTAVIA.Enums.EnumEmailAndExportType.eConsignmentAuditLog_NonUse,
                                                                 typEmailLogLine.RefID,
                                                                 typConnection)
            ' An invalid template stops the run before any database lookup.
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Function

            '2. Get the DepotID
            sRefNo = typEmailLogLine.RefNo

            'get the corresponding barcode scan log id
            sSQL = "SELECT TOP 1 ID FROM BarcodeScanLog " &
                " WHERE ManifestQueueID = " & CStr(typEmailLogLine.RefID)
            ' RefID is concatenated straight into the SQL. TOP 1 with no ORDER BY takes a single
            ' row when several scan logs share the manifest queue ID.
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eError As LANTAVIA.Enums.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(ds)

            ' Neither the Error case nor an empty result (True) exits here. In both, lScanLogID
            ' keeps its default 0 and is still passed to the lookup, so only the ID check after it
            ' decides whether to stop.
            Select Case eError
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' Item returns an Object, which is converted implicitly to Long.
                    lScanLogID = ds.Tables(0).Rows(0).Item("ID")
            End Select

            'get the depot id/reg area from the scanlogid
            typBarcodeScanLogs = clsBarcodeScanLog.GetBarcodeScanLog(lScanLogID, typConnection)
            ' An ID below 1 is treated as "scan log not found" and reported with message
            ' EmailTemplate_48, using the template name and RefNo.
            If typBarcodeScanLogs.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_48", {typEmailTemplate.TemplateName, sRefNo})), MsgBoxStyle.Critical)
                Exit Function
            Else
                lDepotID = typBarcodeScanLogs.DepotID
            End If

            '3. Get a collection of receivers
            typEmailReceivers = Get_Depot_Email(lDepotID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            ' Receivers are filtered by the template's ReceiverEmailTypeID, and a depot with none
            ' of that type ends the run with False.
            If typEmailReceivers.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_49", {typEmailTemplate.TemplateName, sRefNo})), MsgBoxStyle.Critical)
                Exit Function
            End If

            '4. Write each Email Log into the Database
            bSuccess = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(sRefNo, typEmailReceivers, typEmailTemplate, typEmailLogLine, typConnection, lDepotID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Returns a list holding at most one attachment and leaves it empty when rendering fails. The
    ''' MemoryStream is handed to the Attachment and stays open after return; disposing the
    ''' attachment closes it.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As LANTAVIA.Entities.cls_EmailLogLines,
                                      ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Net.Mail.Attachment)
        Dim typAttachmentList As New List(Of Net.Mail.Attachment)
        Try
            Dim bOK As Boolean = False
            Dim impStream As New IO.MemoryStream
            Dim sMimeType As String = "application/pdf"
            Dim sTargetFile As String = "ConsignmentAuditLog.pdf"
            Dim bCSVFlag As Boolean


            ' This flag, read from the EXPORT_MAILING_TYPE row for this email type, switches the
            ' output from the default PDF to CSV.
            bCSVFlag = clsParamVar.GetFlag(typConnection,
                                            "EXPORT_MAILING_TYPE",
                                            LANTAVIA.Enums.ReturnTypes.NumField1,
                                            LANTAVIA.Enums.EnumEmailAndExportType.eConsignmentAuditLog_NonUse,
                                            ReturnTypes.FlagField1)

            If bCSVFlag = True Then
                sMimeType = "text/csv"
                sTargetFile = "ConsignmentAuditLog.csv"
            End If

            'If we have a custom filename then assign it
            If typEmailLogLines.TextField3 > " " Then
                ' Reached when TextField3 sorts after a single space, so Nothing or an empty value
                ' keeps the default name. GetEmailLogLines fills TextField3 from the template
                ' Filename with placeholders replaced.
                sTargetFile = typEmailLogLines.TextField3
            End If


            If bCSVFlag = True Then
                Dim sSpecialParams As String = ""
                ' These extra parameters come from the same parameter row as the CSV flag and are
                ' passed unchanged to BuildExportDocument.
                sSpecialParams = clsParamVar.GetValue(typConnection,
                                      "EXPORT_MAILING_TYPE",
                                      LANTAVIA.Enums.ReturnTypes.NumField1,
                                      LANTAVIA.Enums.EnumEmailAndExportType.eConsignmentAuditLog_NonUse,
                                      ReturnTypes.NumField1)

                ' A custom name that still ends in .pdf gets a matching extension, in any letter
                ' case. For example, "Audit_M100.PDF" becomes "Audit_M100.csv". A count of -1
                ' replaces every occurrence, not only the last one.
                sTargetFile = Replace(sTargetFile, ".pdf", ".csv", 1, -1, CompareMethod.Text)
                Dim fs As New clsFormsReportFormat(typConnection)
                Dim df As New clsMELNEREX_Form(typConnection)

                ' The report item ID is used both to find the linked report format and to filter
                ' candidate forms below.
                Dim lReportItemID As Long = clsParamVar.GetID(typConnection,
                                                                "LANTAVIA_FORMS_REPORT_ITEM",
                                                                LANTAVIA.Enums.enumLANTAVIAFormsReportItem.eBarcodeScanLog,
                                                                ReturnTypes.NumField1)

                ' A form linked directly to the report format wins. Otherwise, and only when the
                ' barcode scan log report item is active, the active consignment PDF form of that
                ' item is used. If neither applies, typMELNEREXForm stays a new object.
                Dim typLANTAVIAFormRF As cls_FormsReportFormat = fs.GetFormsReportFormat(" WHERE [ReportItemID] = " & CStr(lReportItemID))
                Dim typMELNEREXForm As cls_MELNEREX_Form = New cls_MELNEREX_Form
                If typLANTAVIAFormRF.MELNEREXFormID > 0 Then
                    typMELNEREXForm = df.GetMELNEREX_Form(typLANTAVIAFormRF.MELNEREXFormID)
                Else
                    If clsParamVar.GetFlag(typConnection,
                                            "LANTAVIA_FORMS_REPORT_ITEM",
                                            LANTAVIA.Enums.ReturnTypes.NumField1,
                                            LANTAVIA.Enums.enumLANTAVIAFormsReportItem.eBarcodeScanLog,
                                            ReturnTypes.FlagField1) = True Then
                        Dim sSQL As String = ""
                        sSQL = "WHERE Active=1 AND ReportItemID = " & CStr(lReportItemID) & " AND TypeID = " & CStr(clsParamVar.GetID(typConnection,
                                                                        "LANTAVIA_FORMS_TYPE",
                                                                        LANTAVIA.Enums.enumLANTAVIAFormsType.eConsignment_pdf,
                                                                        ReturnTypes.NumField1))
                        typMELNEREXForm = df.GetMELNEREX_Form(sSQL)
                    End If
                End If

                'Get MELNEREXReport
                Dim typMELNEREXReport As cls_MELNEREX_Report = clsMELNEREX_Report.GetMELNEREXReport(typMELNEREXForm.MELNEREXReportID,
                                                                                typConnection)
                ' The Using block disposes the exporter even when the export throws. The export
                ' writes into impStream, filtered to the row whose ID equals the log line's RefID.
                Using dc As New clsMELNEREX_Common(typConnection)
                    bOK = dc.BuildExportDocument(typMELNEREXReport,
                                             eEmailAttachFileType.PDFOctect,
                                             impStream,
                                             sTargetFile,
                                             sMimeType,
                                             "Where ID = " & CStr(typEmailLogLines.RefID), sSpecialParams)
                End Using
            Else
                ' The PDF path prints the LANTAVIA form for this RefID straight into impStream.
                With New clsLANTAVIAForms(typConnection,
                                     LANTAVIA.Enums.enumLANTAVIAFormsReportItem.eBarcodeScanLog)
                    ' The form is printed for the single record whose ID equals RefID.
                    .Criteria("ID") = typEmailLogLines.RefID
                    .ReportDestination = LANTAVIA.Enums.enumLANTAVIAFormsOutputDestination.eStream
                    .ReportStream = impStream
                    bOK = .Print()
                    .Dispose()
                End With
            End If

            ' When either renderer reports failure, no attachment is added and the caller gets an
            ' empty list.
            If bOK = True Then
                ' Setting Name on the content type gives recipients sTargetFile as the
                ' attachment's file name.
                Dim ct As New System.Net.Mime.ContentType(sMimeType) With {.Name = sTargetFile}

                ' Writing left the stream at its end, and Attachment reads from the current
                ' position. Without this rewind the attachment would be empty.
                impStream.Position = 0
                Dim filename As New Net.Mail.Attachment(impStream, ct)

                typAttachmentList.Add(filename)
            End If
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAttachmentList
    End Function

    ''' <summary>
    ''' Fills the caller's typEmailLogLine in place and returns a list that holds that same object.
    ''' Each receiver becomes an address on it, not a separate log line. With no receivers, the line
    ''' is left unchanged and an empty list is returned.
    ''' </summary>
    Public Shared Function GetEmailLogLines(ByVal sRefNo As String,
                                            ByVal typEmailReceivers As List(Of LANTAVIA.Entities.cls_Email),
                                            ByVal typEmailTemplate As LANTAVIA.Entities.cls_EmailDocumentTemplate,
                                            ByVal typEmailLogLine As LANTAVIA.Entities.cls_EmailLogLines,
                                           ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                           ByVal lDepotID As Long) As List(Of LANTAVIA.Entities.cls_EmailLogLines)

        Dim typEmailLogLines As New List(Of LANTAVIA.Entities.cls_EmailLogLines)
        Try
            'Exit if we havent got any receivers
            If typEmailReceivers.Count < 1 Then Return typEmailLogLines
            'used to hold the hashvalues and substitute in the document
            Dim hshValues As Hashtable = New Hashtable
            Dim sSenderEmailAddress As String = ""

            hshValues.Clear()
            ' Only <<REFNO>> goes through ReplaceHashValues. The depot placeholders in the subject
            ' are replaced afterwards with plain Replace.
            hshValues.Add("<<REFNO>>", sRefNo)

            Dim typDepot As LANTAVIA.Entities.cls_TMS_Depot = clsTMS_Depot.GetTMS_Depot(lDepotID, typConnection)
            ' The sender is the depot's address of the template's SenderEmailTypeID. When that
            ' address is blank, the template's own sender is used instead.
            sSenderEmailAddress = clsEmail.GetEmail(LANTAVIA.Enums.ReferenceType.eDepot,
                                                    lDepotID,
                                                    typEmailTemplate.SenderEmailTypeID,
                                                    typConnection).EmailAddress

            'Create the email log line
            With typEmailLogLine
                'add new log line
                If sSenderEmailAddress <> "" Then
                    .Sender = sSenderEmailAddress 'depot email for mailtype = barcode scan log
                Else
                    .Sender = typEmailTemplate.Sender
                End If
                .CC = typEmailTemplate.CCEmail
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .RefNo = sRefNo
                ' StatusID and GroupStatusID both start at the same eATD status ID.
                .StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.eATD, typConnection, LANTAVIA.Enums.ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.eATD, typConnection, LANTAVIA.Enums.ReturnTypes.ID)
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, hshValues, typConnection)
                ' Replace here is case-sensitive, which is why two spellings of the description
                ' placeholder are listed. For example, the subject "Audit <<REFNO>> <<DEPOTCODE>>"
                ' with RefNo "M100" and depot code "D1" becomes "Audit M100 D1".
                .Subject = Replace(.Subject, "<<DEPOTCODE>>", typDepot.Code)
                .Subject = Replace(.Subject, "<<DEPOTDESCRIPTION>>", typDepot.Name)
                .Subject = Replace(.Subject, "<<DepotDescription>>", typDepot.Name)
                .Subject = Replace(.Subject, "<<DEPOTNAME>>", typDepot.Name)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, hshValues, True, typConnection)
                .TextField3 = typEmailTemplate.Filename
                ' This overwrites the assignment above with the placeholder-substituted file name.
                ' GetMailAttachment reads it back as the attachment name.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, hshValues, typConnection)
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With


            ' The line is added before the loop. Because the list holds a reference to the same
            ' object, addresses added in the loop still appear in the returned item.
            typEmailLogLines.Add(typEmailLogLine)

            For Each typdes As LANTAVIA.Entities.cls_Email In typEmailReceivers
                ' A blank receiver address is reported with EmailTemplate_50 and skipped, and the
                ' remaining receivers are still processed. If every address is blank, the line is
                ' returned with no added addresses.
                If typdes.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_50", {typEmailTemplate.TemplateName, typEmailLogLine.RefNo})), MsgBoxStyle.Critical)
                    Continue For
                End If

                ' Each added address gets the status ID stored in the EMAILLOGDETAIL_STATUS
                ' parameter for eATD.
                typEmailLogLine.AddNewAddress(typdes.EmailAddress, clsParamVar.GetID(typConnection,
                                                                                    "EMAILLOGDETAIL_STATUS",
                                                                                    LANTAVIA.Enums.EnumEmailLogDetailStatus.eATD,
                                                                                    LANTAVIA.Enums.ReturnTypes.NumField1))

            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmailLogLines
    End Function

    ''' <summary>
    ''' An lEmailTypeID of 0, the default, is passed unchanged to GetEmails. If the lookup throws,
    ''' an empty list is returned.
    ''' </summary>
    Public Shared Function Get_Depot_Email(ByVal lDepotID As Long,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                          Optional lEmailTypeID As Long = 0) As List(Of LANTAVIA.Entities.cls_Email)
        Dim typEmail As New List(Of LANTAVIA.Entities.cls_Email)
        Try
            typEmail = clsEmail.GetEmails(LANTAVIA.Enums.ReferenceType.eDepot,
                                          lDepotID,
                                          typConnection,
                                          lEmailTypeID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typEmail
    End Function

#Region "IDisposable Support"
    ' To detect redundant calls
    Private disposedValue As Boolean = False

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' No resources are released in either branch. The method only records that disposal has
        ' happened.
        If disposedValue = False Then
            If disposing = True Then
                ' Dispose managed state (managed objects).
            End If

        End If
        ' The flag is set on every call, including repeat calls.
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance once it has been disposed.
        GC.SuppressFinalize(Me)
    End Sub


#End Region

End Class
