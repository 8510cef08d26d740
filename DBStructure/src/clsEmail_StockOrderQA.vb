' Turns a queued stock-order QA email log line into a ready-to-send message and builds its PDF
' attachment. CreateEmail loads and validates the template for the line's export type, resolves
' receivers in one of two ways chosen by a parameter flag, then hands off to GetEmailLogLines.
' GetEmailLogLines fills the subject, body and file name by mail merge and attaches the receiver
' addresses. The result is saved back as one list. GetMailAttachments runs later on the saved
' line: it renders the configured report to PDF, using the line's TextField3 as the file name.
Imports System.Collections.Generic
Imports System.Net.Mail
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.IO
Imports System.Web
Imports Winsock
Imports Newtonsoft.Json
Imports System.Security.Cryptography

Public Class clsEmail_StockOrderQA
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when the completed log line is saved. Invalid template, no receivers or
    ''' any exception all return False, and exceptions are reported through the connection's error
    ''' handler.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim colReceiverEmail As New List(Of cls_Email)
            Dim typEmailLogLines As New List(Of cls_EmailLogLines)
            ' The header export type is the key for the template, the parameter lookup, the
            ' receiver lookup and the merge data in GetEmailLogLines.
            Dim enumEmailAndExportType As EnumEmailAndExportType = DirectCast(typEmailLogLine._HeaderEmailAndExportType, EnumEmailAndExportType)
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(enumEmailAndExportType, typEmailLogLine.RefID, typConnection, False, 0)

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try

            Dim iReceiverReferenceTypeeNum As Long = typEmailTemplate._ReceiverReferenceTypeeNum
            Dim typEmailExportToMailReceiver As cls_Param = clsParamVar.GetClass(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, enumEmailAndExportType, False)
            ' With flag 6 set on the EXPORT_MAILING_TYPE row for this export type, receivers come
            ' from the document's own receiver list. Otherwise they are looked up through a
            ' stock-order QA reference ID.
            If typEmailExportToMailReceiver.GetFlagField(6) = 1 Then
                colReceiverEmail = clsEmailDocumentTemplate.GetDocumentReceivers(enumEmailAndExportType, typEmailLogLine.RefID, typEmailTemplate.ReceiverEmailTypeID, typConnection)

            Else
                Dim lStockOrderQATypeReferenceID As Long = clsEmailDocumentTemplate.GetDocumentReceiverReferenceID(enumEmailAndExportType, typEmailLogLine.RefID, typConnection)
                ' A reference ID of zero or less leaves the receiver list empty, so the next check
                ' ends the method with False.
                If lStockOrderQATypeReferenceID > 0 Then
                    colReceiverEmail = clsStockOrderQAEmail.GetReceiverEmail(ReferenceType._3FStockOrderQA, lStockOrderQATypeReferenceID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
                End If
            End If
            If colReceiverEmail.Count < 1 Then Exit Try

            ' The template object is passed in, and any sender details it receives are used in
            ' GetEmailLogLines. bResult is overwritten on the next line, so only the save outcome
            ' reaches the caller.
            bResult = clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typEmailLogLine.RefID, typConnection)

            bResult = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typEmailTemplate, colReceiverEmail, typEmailLogLine, typConnection), typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
HereExit:
        Return bResult
    End Function

    ''' <summary>
    ''' Fills the incoming log line in place from the template and the first merge-data row, then
    ''' adds it as the single entry of the returned list. If receivers are missing or an error
    ''' occurs, the list comes back empty.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim typEmailResult As New List(Of cls_EmailLogLines)
        Try
            If typEmailReceivers.Count < 1 Then GoTo HereExit
            Dim htbFields As New Hashtable
            Dim htbBodyFields As New Hashtable

            ' Only row 0 of this view is read. With no rows, the indexer throws inside the loop,
            ' the error is reported, and an empty list is returned.
            Dim typMailMergeData As DataView = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection, 0)


            For Each typColumn As DataColumn In typMailMergeData.Table.Columns
                If typColumn.ColumnName.ToLower = "htmlbody" Then
                    ' The htmlbody column is registered under two keys: the raw placeholder and
                    ' its HTML-encoded form. An HTML template may hold "<<htmlbody>>" as
                    ' "&lt;&lt;htmlbody&gt;&gt;", and only the second key matches that. The
                    ' lower-case compare accepts the column name in any case, but the key keeps
                    ' the name as written.
                    htbBodyFields.Add("<<" & typColumn.ColumnName & ">>", typMailMergeData(0)(typColumn.ColumnName).ToString)
                    htbBodyFields.Add(HttpUtility.HtmlEncode("<<" & typColumn.ColumnName & ">>"), typMailMergeData(0)(typColumn.ColumnName).ToString)
                Else
                    ' Every other column becomes a "<<Name>>" key. For example, a column No
                    ' holding 57 maps "<<No>>" to "57".
                    htbFields.Add("<<" & typColumn.ColumnName & ">>", typMailMergeData(0)(typColumn.ColumnName).ToString)
                End If
            Next

            With typEmailLogLine
                .CC = typEmailTemplate.CCEmail
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Sender = typEmailTemplate.Sender
                ' The line status and the group status both start as the pending-send ID.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PendingSend, typConnection, ReturnTypes.ID)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.PendingSend, typConnection, ReturnTypes.ID)

                .Subject = typEmailTemplate.Subject
                ' The subject is merged with the ordinary fields only, so an htmlbody placeholder
                ' in the subject stays as written.
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htbFields, typConnection)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htbFields, True, typConnection)

                ' Body fields are merged after the ordinary pass. As a result, placeholders inside
                ' the inserted htmlbody content are not replaced by the ordinary fields.
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htbBodyFields, False, typConnection)

                ' The template's file name is merged and stored in TextField3, which
                ' GetMailAttachments later reads as the PDF name. Example: "Report_<<No>>" with No
                ' = 57 becomes "Report_57", and the next step makes it "Report_57.pdf". A name
                ' already ending in ".PDF" in any case is left unchanged.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htbFields, typConnection)
                If .TextField3 <> "" Then
                    If .TextField3.ToUpper.EndsWith(".PDF") = False Then .TextField3 &= ".pdf"
                End If
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            ' The line is added before its addresses. If the receiver loop throws part way, the
            ' returned list still holds the line with the addresses added so far.
            typEmailResult.Add(typEmailLogLine)

            For Each typMail In typEmailReceivers
                ' Blank or whitespace-only addresses are skipped silently. Each other address is
                ' added with the pending-send ID from EMAILLOGDETAIL_STATUS.
                If typMail.EmailAddress.Trim <> "" Then
                    typEmailLogLine.AddNewAddress(typMail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.PendingSend, ReturnTypes.NumField1, False))
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
HereExit:
        Return typEmailResult
    End Function

    ''' <summary>
    ''' This is an instance method, unlike the shared ones above. It returns an empty list when no
    ''' report item is configured or when rendering fails.
    ''' </summary>
    Public Function GetMailAttachments(ByVal typEmailLogLines As LANTAVIA.Entities.cls_EmailLogLines, ByVal typConnection As IConnectionVars, Optional ByVal sOutputPath As String = "") As List(Of System.Net.Mail.Attachment)
        Dim typMailAttachments As New List(Of System.Net.Mail.Attachment)
        Dim typLANTAVIAForms As clsLANTAVIAForms = Nothing
        Try
            Dim sFilename As String = ""

            Dim msPDFImage As New MemoryStream
            Dim toolID As Long
            Dim LANTAVIAFormsReportItem As enumLANTAVIAFormsReportItem
            Dim setCriteria As String = ""
            ' Flag 5 on the export type's row turns on report attachments. NumField8 identifies
            ' the report item, and TextField3 names the criteria field. With the flag off, all
            ' three variables keep their initial values.
            If clsParamVar.GetFlag(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.FlagField5, False) = True Then
                toolID = Convert.ToInt64(clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.NumField8, False, False))
                LANTAVIAFormsReportItem = clsParamVar.GetEnum(typConnection, "LANTAVIA_FORMS_REPORT_ITEM", toolID, ReturnTypes.NumField1, False)
                setCriteria = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.TextField3, False, False)
            End If


            ' No configured report means no attachment.
            If LANTAVIAFormsReportItem = enumLANTAVIAFormsReportItem.None Then Exit Try

            ' With no criteria field configured, "ID" is used, so the report is filtered on that
            ' field equal to RefID.
            If setCriteria.Trim = "" Then setCriteria = "ID"

            sFilename = typEmailLogLines.TextField3
            ' Without a merged name, the parameter description is used. For example, "Stock QA"
            ' becomes "Stock QA.pdf". Because ".pdf" is appended there, the check below adds
            ' nothing further in that case.
            If sFilename = "" Then
                sFilename = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, typEmailLogLines._HeaderEmailAndExportType, ReturnTypes.Description, False, False)
                sFilename &= ".pdf"
            End If
            If sFilename.ToUpper.EndsWith(".PDF") = False Then sFilename &= ".pdf"
            typLANTAVIAForms = New clsLANTAVIAForms(typConnection, LANTAVIAFormsReportItem)
            typLANTAVIAForms.Criteria(setCriteria) = typEmailLogLines.RefID

            ' The same output path plus file name is given to the legacy arguments and, below,
            ' read back as a fallback.
            typLANTAVIAForms.SetLegacyArguments(typEmailLogLines.RefID, sOutputPath & sFilename)
            typLANTAVIAForms.ReportDestination = enumLANTAVIAFormsOutputDestination.ToMemoryStream
            typLANTAVIAForms.ReportStream = msPDFImage
            typLANTAVIAForms.Print()
            ' If printing wrote nothing to the memory stream, the PDF is read from the file at
            ' sOutputPath & sFilename instead. A missing file throws and leads to an empty list.
            If msPDFImage.Length = 0 Then
                msPDFImage = New MemoryStream(File.ReadAllBytes(sOutputPath & sFilename))
            End If
            Dim typContentType As New System.Net.Mime.ContentType("application/pdf")
            typContentType.Name = sFilename
            ' The stream is rewound because the attachment reads its content from the current
            ' position.
            msPDFImage.Position = 0
            Dim typMailAttachment As New System.Net.Mail.Attachment(msPDFImage, typContentType)
            typMailAttachments.Add(typMailAttachment)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            ' The forms object is disposed whether printing succeeded or threw. The PDF stream is
            ' not disposed here, because the returned attachment still reads from it.
            If typLANTAVIAForms IsNot Nothing Then typLANTAVIAForms.Dispose()
        End Try
HereExit:
        Return typMailAttachments
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Dispose has no resources to release; this flag only records that it ran.
    ''' </summary>
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Me.disposedValue = False Then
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
