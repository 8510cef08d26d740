' Builds the outgoing email for a CRM note. CreateEmail loads the note named by the log line's
' RefID, then fetches and validates the CRM note template. It resolves the note's parameter
' descriptions and the linked prospect, debtor or creditor, fills the log line and saves it
' through clsEmailLogLines.SaveOrUpdateEmailLogLines. GetFilename turns the template's filename
' pattern into the attachment name kept in TextField3. Failures go to the connection's error
' handler and end in a False result rather than an exception.
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsResErrorHandler
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports System.Net.Mail
Imports LANTAVIA.Enums


Public Class clsEmail_CRM_Notes
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when the filled log line was saved. The email goes to the note's assigned
    ''' user with the note's manager copied in, while sender, BCC, reply-to, subject and HTML body
    ''' come from the template.
    ''' </summary>
    Public Shared Function CreateEmail(typEmailLogLine As cls_EmailLogLines, typConnection As IConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim lstNewEmailLogLine As New List(Of cls_EmailLogLines)
            Dim typEmailTemplate As New cls_EmailDocumentTemplate

            Dim typNote As cls_CRM_Notes
            Dim typTransactionType As cls_Param
            Dim typType As cls_Param
            Dim typStatus As cls_Param
            Dim typCategory As cls_Param
            Dim typCode As cls_Param
            Dim typSentToUser As cls_User
            Dim typCCToUser As cls_User

            Dim strFileName As String = ""
            Dim strTypeCode As String = ""
            Dim strType As String = ""

            typNote = clsCRM_Notes.GetCRM_Notes(typEmailLogLine.RefID, typConnection)

            ' Get the Email Template
            If typNote.ID < 1 Then
                ' A note ID below 1 means RefID matched no note, so EmailTemplate_33 is logged
                ' with the RefID and nothing is saved.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception(typConnection.chlHandler.GetMLMessage("EmailTemplate_33", {typEmailLogLine.RefID})), vbCritical)
                GoTo Function_CleanUp
            Else
                typEmailTemplate = clsEmailTemplate.GetEmailTemplate(EnumEmailAndExportType.CRMNote, typNote.ID, typConnection, False, 0)
            End If

            ' Validate typEmailTemplate
            If clsEmailTemplate.ValidateEmailTemplate(typEmailTemplate, typConnection) = False Then
                GoTo Function_CleanUp
            End If

            With typNote
                typTransactionType = typConnection.prmParameters.GetParamClass("CRM_NOTES_TYPE", .NotesTypeID)
                typType = typConnection.prmParameters.GetParamClass("CRM_PROGRESSION_STATUS", .ProgressionStatusID)
                typStatus = typConnection.prmParameters.GetParamClass("CRM_STATUS", .StatusID)
                typCategory = typConnection.prmParameters.GetParamClass("CRM_CATEGORY", .CategoryID)
                typCode = typConnection.prmParameters.GetParamClass("CRM_CODE", .CodeID)
                ' NumField1 of the note-type parameter picks the party the note belongs to: 1
                ' prospect, 0 debtor, 2 creditor. Any other value leaves strTypeCode and strType
                ' empty, so <<TYPECODE>> and <<TYPENAME>> are replaced with nothing.
                Select Case typTransactionType.NumField1
                    Case 1
                        Dim typProspect As cls_Prospect = clsProspect.GetProspect(.ProspectID, typConnection, False)
                        strTypeCode = typProspect.ProspectNo
                        strType = typProspect.ProspectName
                    Case 0
                        Dim typDebtor As cls_Debtor = clsDebtor.GetDebtor(.DebtorID, typConnection, False, False)
                        strTypeCode = typDebtor.DebtorNo
                        strType = typDebtor.DebtorName
                    Case 2
                        Dim typCreditor As cls_Creditor = clsCreditor.GetCreditor(.CreditorID, typConnection, False)
                        strTypeCode = typCreditor.Code
                        strType = typCreditor.Name

                End Select

                ' The assigned user is the To recipient; the manager fetched next becomes the CC.
                typSentToUser = clsUser.GetUser(.AssignedToUserID, typConnection)

                typCCToUser = clsUser.GetUser(.ManagerID, typConnection)

                ' Uses the already validated template; a blank template filename gives an empty
                ' TextField3.
                strFileName = GetFilename(.TxnNo, typEmailTemplate, typConnection)
            End With


            ' Update the subject
            With typEmailLogLine
                ' Both the line status and the group status start as New_.
                .StatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.id)
                .GroupStatusID = clsEmailLogLineStatusVar.GetValue(EnumEmailLogDetailStatus.New_, typConnection, ReturnTypes.id)

                .Sender = typEmailTemplate.Sender
                .BCC = typEmailTemplate.BCCEmail
                .ReplyTo = typEmailTemplate.ReplyTo

                .CC = typCCToUser.Email

                ' The recipient's own status comes from the EMAILLOGDETAIL_STATUS parameter, a
                ' separate lookup from the line's StatusID.
                .AddNewAddress(typSentToUser.Email, clsParamVar.GetID(typConnection, "EMAILLOGDETAIL_STATUS", EnumEmailLogDetailStatus.New_, ReturnTypes.NumField1, False))

                .RefNo = typNote.TxnNo
                .Subject = typEmailTemplate.Subject
                ' Placeholders are filled one after another from the template subject, e.g. "Note
                ' <<NOTETXNNO>> - <<TYPENAME>>" with TxnNo N42 and a debtor named ABC becomes
                ' "Note N42 - ABC".
                .Subject = Replace(.Subject, "<<NOTETXNNO>>", typNote.TxnNo)
                .Subject = Replace(.Subject, "<<NOTETYPE>>", typTransactionType.Description)
                .Subject = Replace(.Subject, "<<TYPECODE>>", strTypeCode)
                .Subject = Replace(.Subject, "<<TYPENAME>>", strType)
                .Emailbody = typEmailTemplate._TemplateContent_HTML.ToString
                .TextField3 = strFileName
                .SendAsOneEmail = typEmailTemplate.SendAsOneEmail
            End With

            'Create EmailLogLine for the next Email
            lstNewEmailLogLine.Add(typEmailLogLine)

            'save list of EmailLogLine for processing
            bReturn = clsEmailLogLines.SaveOrUpdateEmailLogLines(lstNewEmailLogLine, typConnection)

' The lookup and validation failures jump here with bReturn still False, skipping the save.
Function_CleanUp:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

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

    ''' <summary>
    ''' Trims the template filename, replaces every &lt;&lt;NOTETXNNO&gt;&gt; with the note's TxnNo
    ''' using a case-sensitive match, and appends .pdf. For example "Note_&lt;&lt;NOTETXNNO&gt;&gt;"
    ''' with TxnNo N42 gives "Note_N42.pdf", while a blank or all-space filename returns "" with no
    ''' extension.
    ''' </summary>
    Public Shared Function GetFilename(sTxnNo As String, typEmailTemplate As cls_EmailDocumentTemplate, typConnection As IConnectionVars) As String
        Dim strReturn As String = ""
        Try
            strReturn = typEmailTemplate.Filename.Trim

            If strReturn = "" Then GoTo NoFileRequired

            strReturn = Replace(strReturn, "<<NOTETXNNO>>", sTxnNo, 1, -1, vbBinaryCompare)
            strReturn &= ".pdf"


NoFileRequired:

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return strReturn
    End Function

    Public Shared Function GetMailAttachment(sOutputFolder As String, typEmailLogLines As cls_EmailLogLines, typConnection As IConnectionVars) As List(Of Attachment)
        Dim listAttachment As New List(Of Attachment)
        Try

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return listAttachment
    End Function
End Class
