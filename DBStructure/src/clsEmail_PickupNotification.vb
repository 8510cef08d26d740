' Queues a pickup notification email for a consignment and renders its CMR form as a PDF
' attachment. CreateEmail loads the consignment from the log line's RefID, gets the pickup
' template and picks depot addresses of the consignment's sender. It hands them to
' GetEmailLogLines, which fills the log line with placeholder-replaced subject, body and filename
' before the line is saved. GetMailAttachment later uses the same RefID and the TextField3
' filename to print the form into memory and attach it. Failures go to the connection's error
' handler and show up as False or an empty list.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Mail
Imports System.Net.Mime
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Public Class clsEmail_PickupNotification

    Implements IDisposable

    ''' <summary>
    ''' Returns True only when the filled log line is saved. A consignment ID below 1, a failed
    ''' template check or no depot addresses stops the method before anything is saved.
    ''' </summary>
    Public Shared Function CreateEmail(ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As Boolean
        Dim b As Boolean = False
        Try
            Dim lstEmailLogLines As New List(Of cls_EmailLogLines)
            Dim typConsignment As cls_TMS_Consignment
            Dim typEmailTemplate As New cls_EmailDocumentTemplate
            Dim lstEmails As List(Of cls_Email)

            typConsignment = clsConsignment.GetConsignment(typEmailLogLine.RefID, typConnection)
            If typConsignment.ID < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_23", typEmailLogLine.RefID)))
                Exit Try
            End If

            typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.Pickup_Notification, typConsignment.ID, typConnection)

            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then Exit Try
            ' Sender-depot addresses matching the template's receiver email type are preferred.
            ' When none match, the depot's default addresses are used instead.
            lstEmails = clsEmail.GetEmails(ReferenceType.depot, typConsignment.SenderID, typConnection, typEmailTemplate.ReceiverEmailTypeID)
            If lstEmails.Count = 0 Then lstEmails = clsEmail.GetDefaultEmails(ReferenceType.depot, typConsignment.SenderID, typConnection)
            If lstEmails.Count < 1 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_42", typConsignment.Consignment_Number)))
                Exit Try
            End If
            lstEmailLogLines = GetEmailLogLines(typConsignment, lstEmails, typEmailTemplate, typEmailLogLine, typConnection)
            b = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstEmailLogLines, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return b
    End Function

    ''' <summary>
    ''' Returns a list holding only the caller's log line, filled in place, with each non-blank
    ''' receiver address added. An empty receiver list returns an empty list and leaves the line
    ''' untouched.
    ''' </summary>
    Private Shared Function GetEmailLogLines(ByVal typConsignment As cls_TMS_Consignment, ByVal typEmailReceivers As List(Of cls_Email), ByVal typEmailTemplate As cls_EmailDocumentTemplate, ByVal typEmailLogLine As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of cls_EmailLogLines)
        Dim lstUnknownEmails As New List(Of cls_EmailLogLines)

        Try
            If typEmailReceivers.Count < 1 Then Exit Try
            ' <<CONSIGNMENTNO>> is the only placeholder, and it is substituted in the subject,
            ' body and filename alike.
            Dim htHash As New Hashtable

            htHash.Clear()
            htHash.Add("<<CONSIGNMENTNO>>", typConsignment.Consignment_Number)
            With typEmailLogLine
                .BCC = typEmailTemplate.BCCEmail
                .CC = typEmailTemplate.CCEmail
                .ReplyTo = typEmailTemplate.ReplyTo
                .RefNo = typConsignment.Consignment_Number
                .Sender = typEmailTemplate.Sender
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Ready, typConnection)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.Ready, typConnection)
                .Subject = typEmailTemplate.Subject
                .Subject = clsEmail_Common.ReplaceHashValues(.Subject, htHash, typConnection)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .Emailbody = clsEmail_Common.ReplaceHashValues(.Emailbody, htHash, True, typConnection)
                .TextField3 = clsEmail_Common.ReplaceHashValues(typEmailTemplate.Filename, htHash, typConnection)
                ' A template filename that resolves to empty falls back to Consignment.pdf, so
                ' GetMailAttachment still gets a non-empty name.
                If .TextField3 = "" Then .TextField3 = "Consignment.pdf"
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            lstUnknownEmails.Add(typEmailLogLine)
            For Each typEmail As cls_Email In typEmailReceivers
                ' Blank addresses are reported with the consignment number and skipped.
                If typEmail.EmailAddress.Trim = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_43", typConsignment.Consignment_Number)))
                    Continue For
                End If
                typEmailLogLine.AddNewAddress(typEmail.EmailAddress, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.Ready))
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return lstUnknownEmails
    End Function


    ''' <summary>
    ''' This is an instance method, unlike CreateEmail, so callers need an object of this class. It
    ''' renders the CMR form for the consignment into a memory stream and attaches it as
    ''' application/pdf, named after TextField3. A missing consignment, a failed print or an empty
    ''' TextField3 gives an empty list.
    ''' </summary>
    Public Function GetMailAttachment(ByVal typEmailLogLines As cls_EmailLogLines, ByVal typConnection As IConnectionVars) As List(Of Attachment)
        Dim lstAttachments As New List(Of Attachment)
        Try
            Dim stmStream As MemoryStream = New MemoryStream
            Dim sContentType As String = "application/pdf"
            Dim eType As EnumEmailLogDetailRunType = clsEmailLogDetailRunTypeVar.GetEnum(typEmailLogLines.TypeID, typConnection)
            Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typEmailLogLines.RefID, typConnection)
            If typConsignment.ID < 1 Then Return lstAttachments

            'Call form
            Dim oForm As New clsLANTAVIAForms(typConnection, enumLANTAVIAFormsReportItem.CMRNormal)
            ' The form selects its data by ConsignmentID and writes to the supplied stream rather
            ' than to another destination.
            oForm.Criteria("ConsignmentID") = typConsignment.ID
            oForm.ReportDestination = enumLANTAVIAFormsOutputDestination.ExportStream
            oForm.ReportStream = stmStream
            ' And does not short-circuit here, so the form is printed even when TextField3 is
            ' empty; the attachment is added only when both conditions hold.
            If oForm.Print() And typEmailLogLines.TextField3 <> "" Then
                'PDF format
                Dim oContentType As ContentType = New ContentType(sContentType)
                oContentType.Name = typEmailLogLines.TextField3
                ' The stream is rewound so the attachment reads it from the start rather than from
                ' wherever writing left off.
                stmStream.Position = 0
                ' The stream is not closed here. The Attachment reads it when the message is sent
                ' and disposes it when the Attachment itself is disposed.
                Dim oData As Attachment = New Attachment(stmStream, oContentType)
                lstAttachments.Add(oData)
            End If
            oForm.Dispose()
            GC.Collect()
            GC.Collect()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex)
        End Try

        Return lstAttachments
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean = False

    ''' <summary>
    ''' No resources are released; calling Dispose only sets the flag.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposedValue = False Then
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
