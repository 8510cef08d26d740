Imports LANTAVIA.Entities

''' <summary>
''' Builds queued email log lines from an email template, and renders the matching report as a PDF
''' attachment when the mailing type asks for one.
''' </summary>
Public Class clsEmail_Generic
    Implements IDisposable

#Region "Methods"

    ''' <summary>
    ''' Creates the email collection & adds it to the EmailLogLine table. These emails will get send as soon as the EventProcessor
    ''' checks for open lines
    ''' </summary>
    ''' <returns>True = Success created, False = Errors found</returns>
    ''' <remarks>As soon as the process is done, queued the records will be inserted into the EventLogLine table to be processed at a later date but No immediately;this function creates the no email
    ''' and only the records if copies need to be sent to senders etc.</remarks>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines _
                                       , typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim bSuccess = False
        Try
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim colEmail As New List(Of cls_Email)
            Dim colEmailLogLine As New List(Of cls_EmailLogLines)
            Dim enuEmailType As LANTAVIA.Enums.EnumEmailAndExportType
            Dim enuReferenceType As LANTAVIA.Enums.ReferenceType
            Dim lngReferenceID As Long
            Dim bSendText As Boolean

            enuEmailType = typEmailLogLine._HeaderEmailAndExportType


            'Get the emailtemplate
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(enuEmailType, typEmailLogLine.RefID, typConnection)
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) Then

                enuReferenceType = typEmailTemplate._ReceiverReferenceTypeeNum
                ' Flag field 6 of the mailing type decides the receivers. When set, they come
                ' straight from the document. Otherwise they are looked up as emails of the
                ' template's reference type.
                bSendText = clsParamVar.GetClass(typConnection, "EXPORT_MAILING_TYPE", LANTAVIA.Enums.ReturnTypes.NumField1, enuEmailType).GetFlagField(6) = 1


                'Get the email address of the receiver, there should only be 1 receiver,the organizer of an event for exp. If you don't want to send/copy an email to an organizer just drop the cc in the emailrecord
                'for that organizer.
                If bSendText Then
                    colEmail = clsEmailDocumentTemplate.GetDocumentReceivers(enuEmailType, typEmailLogLine.RefID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                Else
                    ' A reference ID of 0 or less leaves colEmail empty, so nothing is saved and
                    ' False is returned.
                    lngReferenceID = clsEmailDocumentTemplate.GetDocumentReceiverReferenceID(enuEmailType, typEmailLogLine.RefID, typConnection)
                    ' Reference ID of Reference Type (Enu in emailtemplate) = ReferenceID of Email (least record?)
                    If lngReferenceID > 0 Then colEmail = clsEmail.GetEmails(enuReferenceType, lngReferenceID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
                End If

                ' With no receivers nothing is saved and bSuccess stays False.
                If colEmail.Count >= 1 Then
                    'Get the receivers of this email based on what was specified in the emailtemplate + appear the recordID's in the template (documentID,MemberID,OrderID..."

                    ' Get the email from the Email Table matching the Email EmailType of the Emailtemplate ( Standard, ... AutoResponder)
                    '  Get the email address from the t_adr_addresstable stuff for the found record, fill in the Sender Email address
                    bSuccess = clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(_typEmailTemplate:=typEmailTemplate, _lngDocumentID:=typEmailLogLine.RefID, typConnection:=typConnection)

                    ' The template sender is only replaced when the document provides a non-empty
                    ' sender address.
                    If typEmailTemplate._DocumentSenderEmailAddress <> "" Then typEmailTemplate.Sender = typEmailTemplate._DocumentSenderEmailAddress

                    'Insert an emailLogLine for every record
                    bSuccess = clsEmailLogLines.SaveOrUpdateEmailLogLines(GetEmailLogLines(typEmailTemplate, colEmail, typEmailLogLine, typConnection), typConnection)

                End If
            End If

        Catch ex As Exception
            ' Errors are reported through the handler and not rethrown. The caller gets whatever
            ' bSuccess held when the error happened.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    Friend Shared Function GetEmailLogLines(typEmailTemplate As cls_EmailDocumentTemplate _
                                      , typEmailReceivers As List(Of cls_Email) _
                                      , typEmailLogLine As cls_EmailLogLines _
                                      , typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of cls_EmailLogLines)
        Dim colEmailLogline As New List(Of cls_EmailLogLines)
        Dim dataRowField As DataColumn

        Try
            'Collect the email Receivers
            If typEmailReceivers.Count < 1 Then Exit Try
            'Get the relevant fields from the email
            Dim hashKeyValues As New Hashtable
            Dim dvResult As DataView = clsMailMerge.GetMailMergeData(typEmailLogLine._HeaderEmailAndExportType, typEmailLogLine.RefID, typConnection)
            For Each dataRowField In dvResult.Table.Columns
                ' Keys look like <<COLUMNNAME>> in upper case, one for each merge column. Every
                ' value comes from the first row, so a view with no rows throws here and the
                ' method returns an empty list. Two columns whose names differ only by case also
                ' make Hashtable.Add throw.
                hashKeyValues.Add("<<" & dataRowField.ColumnName.ToUpper & ">>", dvResult(0)(dataRowField.ColumnName).ToString)
            Next

            'Add values
            With typEmailLogLine
                .CC = typEmailTemplate.CCEmail
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .Sender = typEmailTemplate.Sender
                .StatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.New_, typConnection, 6)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(LANTAVIA.Enums.EnumEmailLogDetailStatus.New_, typConnection, 6)
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, hashKeyValues, typConnection)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, hashKeyValues, True, typConnection)
                ' An empty template file name stays empty, so GetMailAttachments falls back to the
                ' file name parameter for the mailing type.
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, hashKeyValues, typConnection)
                If .TextField3 <> "" AndAlso Not .TextField3.ToUpper.EndsWith(".PDF") Then .TextField3 &= ".pdf"
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            ' since 1 template may result in several different sends but in the end this is the only record useful
            colEmailLogline.Add(typEmailLogLine)

            'add receivers
            For Each typEmailReceiverTemp In typEmailReceivers
                With typEmailReceiverTemp
                    ' Receivers with blank addresses are skipped, so the line may end up with
                    ' fewer addresses than receivers.
                    If .EmailAddress.Trim <> "" Then typEmailLogLine.AddNewAddress(typEmailReceiverTemp.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", 4, LANTAVIA.Enums.ReturnTypes.NumField1))
                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return colEmailLogline
    End Function


    ''' <summary>
    ''' Gets the attachment from an EmailLogLine if a template ID is specified
    ''' </summary>
    ''' <returns>List of attachments to add to the email to send</returns>
    ''' <remarks></remarks>
    Public Function GetMailAttachments(typEmailLogLines As cls_EmailLogLines _
                                  , typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                  , Optional sOutputPath As String = "") As List(Of System.Net.Mail.Attachment)

        Dim collAttachments As New List(Of System.Net.Mail.Attachment)
        Try


            Dim strFileName As String = ""
            Dim reportStream As New IO.MemoryStream
            Dim reportDataItem As Long
            Dim reportDataItemEnum As LANTAVIA.Enums.enumLANTAVIAFormsReportItem
            Dim strGeneratedIdentifierLength As String = ""


            If clsParamVar.GetFlag(typConnection, "EXPORT_MAILING_TYPE", 4, (typEmailLogLines._HeaderEmailAndExportType), 14) Then
                reportDataItem = clsParamVar.GetNumericValue(typConnection, "EXPORT_MAILING_TYPE", 4, CStr(typEmailLogLines._HeaderEmailAndExportType), 22)
                reportDataItemEnum = clsParamVar.GetEnum(typConnection, "LANTAVIA_FORMS_REPORT_ITEM", reportDataItem, LANTAVIA.Enums.ReturnTypes.NumField1)
                strGeneratedIdentifierLength = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", 4, (typEmailLogLines._HeaderEmailAndExportType), 17)

                ' A mailing type without a report item gives an empty attachment list.
                If reportDataItemEnum = LANTAVIA.Enums.enumLANTAVIAFormsReportItem.none Then Exit Try

                ' The criteria key defaults to "ID" when the parameter value is blank.
                If strGeneratedIdentifierLength.Trim = "" Then strGeneratedIdentifierLength = "ID"
                strFileName = typEmailLogLines.TextField3

                If strFileName = "" Then
                    strFileName = clsParamVar.GetValue(typConnection, "EXPORT_MAILING_TYPE", 4, (typEmailLogLines._HeaderEmailAndExportType), 2, False)
                    strFileName &= ".pdf"
                End If
                If strFileName.ToUpper.EndsWith(".PDF") = False Then strFileName &= ".pdf"

                Dim lantaviaForms As New clsLANTAVIAForms(typConnection:=typConnection, eReportItem:=reportDataItemEnum)
                lantaviaForms.Criteria(strGeneratedIdentifierLength) = typEmailLogLines.RefID
                lantaviaForms.SetLegacyArguments({typEmailLogLines.RefID, sOutputPath & strFileName})
                lantaviaForms.ReportDestination = LANTAVIA.Enums.enumLANTAVIAFormsOutputDestination.memoryStream
                lantaviaForms.ReportStream = reportStream
                lantaviaForms.Print()

                ' If Print wrote nothing to the stream, the report is read back from sOutputPath &
                ' strFileName, the same path passed in the legacy arguments. With the default
                ' empty sOutputPath this path is relative to the working directory.
                If reportStream.Length = 0L Then reportStream = New IO.MemoryStream(IO.File.ReadAllBytes(sOutputPath & strFileName))

                ' The Mediatype we need to change here to application/pdf instead of application/vnd.nrws
                Dim ct As New System.Net.Mime.ContentType("application/pdf")
                ' The content type name becomes the file name the receiver sees.
                ct.Name = strFileName
                ' Print leaves the stream at its end, and the attachment reads from the current
                ' position. Without this reset the attachment would be empty.
                reportStream.Position = 0

                Dim eml As New System.Net.Mail.Attachment(reportStream, ct)

                collAttachments.Add(eml)
                ' The report stream is not disposed here because the attachment still reads from
                ' it. Whoever sends the mail disposes the attachment.
                lantaviaForms.Dispose()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return collAttachments
    End Function

#End Region

#Region "IDisposable Support"
    Private disposedValue As Boolean = False ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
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
