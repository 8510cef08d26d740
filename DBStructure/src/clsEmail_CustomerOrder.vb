' Queues customer order emails and renders the order document as an in-memory PDF attachment.
' CreateEmail takes the email type from the log line header, loads the template and gets receivers
' from RetrieveEmailAddresses. It then validates the template, settles the sender address and
' builds the log lines with clsEmail_Generic.GetEmailLogLines before saving them.
' GetMailAttachments later prints the order named by the log line's RefID into a memory stream and
' wraps it as a PDF attachment named from TextField1.
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsResErrorHandler
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Net.Mail

Public Class clsEmail_CustomerOrder


    ''' <summary>
    ''' Picks receivers by one of three routes. When the EMAIL_DOCKET_TO_RECEIVER client preference
    ''' is Yes, the order's destination site emails are used, falling back to the site's default
    ''' email if that has an address. Otherwise flag field 6 of the EXPORT_MAILING_TYPE parameter
    ''' for this email type chooses the document receiver lookup when it is 1, or else the legacy
    ''' route through a receiver reference ID. On an exception the list built so far, possibly
    ''' empty, is returned.
    ''' </summary>
    Private Shared Function RetrieveEmailAddresses(lCustomerOrderID As Long, typEmailTemplate As cls_EmailDocumentTemplate, eEmailAndExportType As EnumEmailAndExportType, typConnection As IConnectionVars) As List(Of cls_Email)
        Dim listEmails As New List(Of cls_Email)

        Try

            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(lCustomerOrderID, typConnection, True)

            If clsClientPreferences.GetClientPrefDefaultID("EMAIL_DOCKET_TO_RECEIVER", typConnection) = clsYesNoVar.Yes(typConnection) Then
                listEmails = clsEmail.GetEmails(ReferenceType.SiteDetails, typCustomerOrder.DestinationID, typConnection, 0)
                If listEmails.Count < 1 Then
                    Dim typEmail As cls_Email = clsEmail.GetDefaultEmail(ReferenceType.SiteDetails, typCustomerOrder.DestinationID, typConnection)
                    If typEmail.EmailAddress <> "" Then
                        listEmails.Add(typEmail)
                    End If
                End If
            Else
                Dim eReferenceType As ReferenceType = typEmailTemplate._ReceiverReferenceTypeeNum

                If clsParamVar.GetClass(typConnection, "EXPORT_MAILING_TYPE", ReturnTypes.NumField1, eEmailAndExportType, False).GetFlagField(6) = 1 Then
                    listEmails = clsEmailDocumentTemplate.GetDocumentReceivers(eEmailAndExportType, typCustomerOrder.ID, typEmailTemplate.ReceiverEmailTypeID, typConnection)
                Else
                    ' Legacy process
                    Dim lReceiverReferenceID As Long = clsEmailDocumentTemplate.GetDocumentReceiverReferenceID(eEmailAndExportType, typCustomerOrder.ID, typConnection)

                    ' A reference ID of 0 or less leaves the list empty.
                    If lReceiverReferenceID > 0 Then
                        listEmails = clsEmail.GetEmails(eReferenceType, lReceiverReferenceID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
                    End If
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return listEmails
    End Function

    Public Shared Function GetMailAttachments(typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Attachment)
        Dim listAttachment As New List(Of Attachment)
        Dim PrintCustomerOrder As clsLANTAVIAForms = Nothing
        Try
            Dim msCustomerOrderReport As New IO.MemoryStream

            Dim strReportName As String = typEmailLogLines.TextField1
            Dim lDocumentFormID As Long = -1

            If strReportName = "" Then
                ' Unspecified file - use the default name
                strReportName = "CustomerOrderDespatchDocket.pdf"
            End If

            ' The check is case-sensitive, so "Docket" becomes "Docket.pdf" while "Docket.pdf" is
            ' kept as it is.
            If Not strReportName.EndsWith(".pdf") Then strReportName &= ".pdf"

            PrintCustomerOrder = New clsLANTAVIAForms(typConnection, EnumLANTAVIAFormsReportItem.CustomerOrder, EnumLANTAVIAFormsOutputDestination.EmailAttachment)
            PrintCustomerOrder.Criteria("CustomerOrderID") = typEmailLogLines.RefID
            PrintCustomerOrder.SetLegacyArguments(typEmailLogLines.RefID)
            PrintCustomerOrder.ReportDestination = EnumLANTAVIAFormsOutputDestination.EmailAttachment
            ' The printer writes the report into this stream; it is not closed here because the
            ' returned Attachment reads from it.
            PrintCustomerOrder.ReportStream = msCustomerOrderReport

            ' Looks up the document form set for this order; when none is found the printer keeps
            ' its own default form.
            lDocumentFormID = clsDebtorDocumentFormat.GetDocumentFormIDByReferenceID(typEmailLogLines.RefID, EnumLANTAVIAFormsReportItem.CustomerOrder, True, typConnection)
            'Skip if lDocumentFormID passed from debtor is invalid.
            If lDocumentFormID > 0 Then
                PrintCustomerOrder.PrintFormID = lDocumentFormID
            End If

            If PrintCustomerOrder.Print Then

                Dim ctAttachment As New Net.Mime.ContentType("application/pdf")
                ctAttachment.Name = strReportName
                ' Rewinds the stream after printing so the attachment reads the report from its
                ' start.
                msCustomerOrderReport.Position = 0

                Dim CustomerOrderAttachment As New System.Net.Mail.Attachment(msCustomerOrderReport, ctAttachment)

                listAttachment.Add(CustomerOrderAttachment)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        Finally
            ' The printer is disposed on success, on failure and after an exception alike.
            If PrintCustomerOrder IsNot Nothing Then PrintCustomerOrder.Dispose()
        End Try

        Return listAttachment
    End Function


    ''' <summary>
    ''' Returns True only when the log lines were saved. An empty receiver list returns False before
    ''' the template is even validated, and a failed validation also leaves False.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        Dim bProceed As Boolean = False

        Try

            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim lstNewEmailLogLine As New List(Of cls_EmailLogLines)

            Dim eEmailAndExportType As EnumEmailAndExportType = typEmailLogLine._HeaderEmailAndExportType
            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(eEmailAndExportType, typEmailLogLine.RefID, typConnection, False, 0)

            'Get list of documentoutput linked to emailandexport
            Dim lstReceivers As List(Of cls_Email) = RetrieveEmailAddresses(typEmailLogLine.RefID, typEmailTemplate, eEmailAndExportType, typConnection)

            If lstReceivers.Count = 0 Then
                Return False
            End If

            'Validate the Email Template
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                GoTo CreateEmailException
            End If

            ' Get the Document "Senders Email Address"
            bProceed = clsEmailDocumentTemplate.GetDocumentSendersEmailAddress(typEmailTemplate, typEmailLogLine.RefID, typConnection)
            ' The returned template object should contain the new sender email address; if not, make it
            Dim strSender As String = typEmailTemplate._DocumentSenderEmailAddress
            ' The document-specific sender takes priority, and the template sender is kept only
            ' when no document sender was found. If both are empty, the sender ends up empty.
            If String.IsNullOrEmpty(strSender) AndAlso Not String.IsNullOrEmpty(typEmailTemplate.Sender) Then
                strSender = typEmailTemplate.Sender
            End If
            typEmailTemplate.Sender = strSender

            ' The value bProceed got from the sender lookup is not checked; it is overwritten by
            ' the save result, so the return value reflects only the save.
            lstNewEmailLogLine = clsEmail_Generic.GetEmailLogLines(typEmailTemplate, lstReceivers, typEmailLogLine, typConnection)

            'Create a the list of EmailLogLine in EmailLogLine table
            bProceed = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstNewEmailLogLine, typConnection)

CreateEmailException:
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bProceed
    End Function

End Class
