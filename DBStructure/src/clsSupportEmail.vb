' Finds open support notes and tasks whose dates have passed and that have a reminder count of
' zero, then emails a reminder for each and marks it as sent. It also sends task emails and lists
' of prepared emails through CentralHandlerLibrary.clsMail. Every method is Shared, and no state
' is kept between calls. The mail server and the default sender and receiver come from the
' EMAIL_SETUP parameter row, which is chosen by an EMAILING_TYPE lookup. When an address is
' missing, the user is asked with a Yes/No prompt. Exceptions are reported through
' chlHandler.Err_Handler and end as a False or empty return.
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports Microsoft.VisualBasic
Imports LANTAVIA.Enums
Imports System.Net.Mail

Public Class clsSupportEmail

    ''' <summary>
    ''' Holds one pending reminder taken from the query rows. A note reminder sets TxnNo, NoteID and
    ''' NoteDesc and leaves TaskID at 0. A task reminder sets TxnNo, NoteID, TaskID and TaskDetail
    ''' and leaves NoteDesc unset.
    ''' </summary>
    Private Class clsNoteTasks
        Public NoteID As Long
        Public TaskID As Long
        Public TxnNo As String
        Public NoteDesc As String
        Public TaskDetail As String
    End Class

    ''' <summary>
    ''' Emails one reminder for each qualifying note and task, marks each as sent, and adds one line
    ''' per sent reminder to the ByRef sListOfIssueNumbers. That string is cleared only when rows
    ''' were found. Returns False on a query error or when a send or mark step fails, and True when
    ''' there is nothing to send. On an exception the result is whatever value the function name
    ''' last held.
    ''' </summary>
    Public Shared Function FindSupportIssuesThatNeedReminders(ByRef sListOfIssueNumbers As String, ByVal typConnection As IConnectionVars) As Boolean
        FindSupportIssuesThatNeedReminders = False
        Try
            Dim sOrderByClause As String = String.Empty
            Dim sSQL As String = ""
            Dim datToday As Date = Now()

            Dim dst As DataSet
            Dim lstNoteReminders As New List(Of clsNoteTasks)
            Dim lstNoteIDAlreadyAdded As New List(Of Long)
            Dim lstTaskIDAlreadyAdded As New List(Of Long)
            Dim lstTaskReminders As New List(Of clsNoteTasks)

            sSQL = Get_SQL_SupportNotesAndTasks(typConnection)

            dst = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the False branch reads rows, from the first table. The True branch and any
            ' other result return True without sending anything and leave sListOfIssueNumbers as
            ' it was passed in.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.ErrorFound
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Dim dvwCurrentSupportNotes As DataView = dst.Tables(0).DefaultView
                    sListOfIssueNumbers = String.Empty

                    lstNoteReminders.Clear()
                    lstNoteIDAlreadyAdded.Clear()

                    ' The LEFT JOIN returns one row per note-and-task pair, so a note with three
                    ' tasks appears three times. lstNoteIDAlreadyAdded keeps each note to one
                    ' reminder. The note test is repeated here because a row can be in the result
                    ' only because its task qualifies.
                    For Each dr As DataRowView In dvwCurrentSupportNotes
                        If (Not lstNoteIDAlreadyAdded.Contains(dr("SupportNotesID"))) Then

                            ' A NULL reminder count is treated as not due, which matches the SQL,
                            ' where NULL = 0 is not true. The overdue-day columns are never NULL,
                            ' because the query wraps them in ISNULL(...,0).
                            If (dr("SupportNoteFollowUpOverDueDays") > 0 OrElse dr("SupportNoteEstCompleteOverDueDays") > 0) AndAlso Not IsDBNull(dr("NoteNumRemindersSent")) AndAlso dr("NoteNumRemindersSent") = 0 Then

                                Dim typNote As New clsNoteTasks
                                typNote.TxnNo = dr("TxnNo")
                                typNote.NoteID = dr("SupportNotesID")
                                typNote.NoteDesc = dr("NoteDescription").ToString
                                lstNoteReminders.Add(typNote)

                                lstNoteIDAlreadyAdded.Add(typNote.NoteID)
                            End If
                        End If
                    Next

                    lstTaskReminders.Clear()
                    lstTaskIDAlreadyAdded.Clear()
                    For Each dr As DataRowView In dvwCurrentSupportNotes
                        ' For a note without tasks, SupportTaskID is NULL; its ToString is empty
                        ' and Val returns 0, so the lTaskID <> 0 test skips the row.
                        Dim lTaskID As Long = Val(dr("SupportTaskID").ToString)
                        If lTaskID <> 0 AndAlso Not lstTaskIDAlreadyAdded.Contains(lTaskID) Then
                            If dr("SupportTaskFollowUpOverDueDays") > 0 AndAlso Not IsDBNull(dr("TaskNumRemindersSent")) AndAlso dr("TaskNumRemindersSent") = 0 Then
                                Dim objTask As New clsNoteTasks
                                objTask.TxnNo = dr("TxnNo")
                                objTask.NoteID = dr("SupportNotesID")
                                objTask.TaskID = lTaskID
                                objTask.TaskDetail = dr("SupportTaskDetail")
                                lstTaskReminders.Add(objTask)
                                lstTaskIDAlreadyAdded.Add(objTask.TaskID)
                            End If
                        End If
                    Next

                    ' The SupportNote object is created once, serves both loops, and is disposed
                    ' at End Using. Starting the result at True makes empty reminder lists count
                    ' as success.
                    Using objNote As New clsEmailLog.SupportNote(typConnection)
                        FindSupportIssuesThatNeedReminders = True
                        For Each objNote_Send_Reminder As clsNoteTasks In lstNoteReminders
                            ' A TaskID of 0 makes this a note-level reminder; the task loop below
                            ' passes each task's own TaskID.
                            FindSupportIssuesThatNeedReminders = objNote.EmailSupportReminder(objNote_Send_Reminder.NoteID, 0, objNote_Send_Reminder.TxnNo, "")
                            If FindSupportIssuesThatNeedReminders Then
                                If sListOfIssueNumbers <> "" Then sListOfIssueNumbers &= vbNewLine
                                sListOfIssueNumbers &= "Support Note: " & objNote_Send_Reminder.TxnNo & " Desc: " & objNote_Send_Reminder.NoteDesc
                                ' The note is marked as sent only after its email succeeds, so a
                                ' failed send leaves it unmarked. A failed update also sets the
                                ' result to False.
                                FindSupportIssuesThatNeedReminders = clsSupport_Notes.UpdateSupportNotes_ReminderEmailSent(objNote_Send_Reminder.NoteID, typConnection)
                            End If
                            ' The first failure in either the send or the update stops the note
                            ' loop, so later notes are neither mailed nor marked in this call.
                            If Not FindSupportIssuesThatNeedReminders Then Exit For
                        Next
                        ' The note outcome is saved here because the task loop reuses the function
                        ' name and would overwrite it. The task loop still runs after a note
                        ' failure.
                        Dim blnNoteRemindersSent As Boolean = FindSupportIssuesThatNeedReminders
                        For Each dr As clsNoteTasks In lstTaskReminders
                            FindSupportIssuesThatNeedReminders = objNote.EmailSupportReminder(dr.NoteID, dr.TaskID, dr.TxnNo, "")
                            If FindSupportIssuesThatNeedReminders Then
                                If sListOfIssueNumbers <> "" Then sListOfIssueNumbers &= vbNewLine
                                ' Lines look like "Support Note: 1042 Task detail: Call back",
                                ' with a vbNewLine before each line except the first. Note lines
                                ' use "Desc:" instead.
                                sListOfIssueNumbers &= "Support Note: " & dr.TxnNo & " Task detail: " & dr.TaskDetail.ToString
                                FindSupportIssuesThatNeedReminders = clsSupportTask.UpdateSupportTask_ReminderEmailSent(dr.TaskID, typConnection)
                            End If
                            ' As with notes, the first failed task stops the loop and leaves the
                            ' remaining tasks unsent.
                            If Not FindSupportIssuesThatNeedReminders Then Exit For
                        Next
                        ' The result is False if either loop stopped on a failure. For example, if
                        ' all notes succeed and the second of three tasks fails, the result is
                        ' False and the third task is unsent. If all tasks succeed after a note
                        ' failure, the result is also False. If lstTaskReminders is empty, the
                        ' note result stands.
                        If Not blnNoteRemindersSent Then FindSupportIssuesThatNeedReminders = False
                    End Using
                    Return FindSupportIssuesThatNeedReminders

                Case TrueFalseErrorType.True
                    Return True
                Case Else
                    Return True
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the reminder query as one fixed string with no parameters. If building it throws, the
    ''' error is reported and String.Empty is returned.
    ''' </summary>
    Private Shared Function Get_SQL_SupportNotesAndTasks(ByVal typConnection As IConnectionVars) As String
        Get_SQL_SupportNotesAndTasks = String.Empty
        Try
            Dim sSQL As String = ""

            ' The inner SELECT computes the derived columns, so the outer WHERE can filter on
            ' their aliases, which a WHERE in the same SELECT cannot use.
            sSQL &= "SELECT * FROM" & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= "SELECT " & vbNewLine
            sSQL &= "	SN.[TxnNo]" & vbNewLine
            sSQL &= "	,SN.[Detail] AS SupportNoteDetail" & vbNewLine
            sSQL &= "	,ST.Detail AS SupportTaskDetail" & vbNewLine
            sSQL &= "	,ST.FollowUpDate AS SupportTaskFollowupDate" & vbNewLine
            ' DATEDIFF in days from the stored date to now is positive only when the date has
            ' passed: two days ago gives 2, today gives 0, tomorrow gives -1. ISNULL turns a
            ' missing date into 0, so a missing date never counts as overdue.
            sSQL &= "	,ISNULL(DATEDIFF(d,ST.[FollowUpDate],GETDATE()),0) AS SupportTaskFollowUpOverDueDays" & vbNewLine
            sSQL &= "	,ISNULL(DATEDIFF(d,SN.[FollowupDate],GETDATE()),0) AS SupportNoteFollowUpOverDueDays" & vbNewLine
            sSQL &= "	,ISNULL(DATEDIFF(d,SN.[EstCompDate],GETDATE()),0) AS SupportNoteEstCompleteOverDueDays" & vbNewLine
            sSQL &= "	,SN.[ID] AS SupportNotesID" & vbNewLine
            sSQL &= "	,ST.ID AS SupportTaskID" & vbNewLine
            sSQL &= "	,PNOTESTATUS.Code AS SupportNotesStatusCode" & vbNewLine
            sSQL &= "	,PNOTESTATUS.Description AS SupportNotesStatusDesc" & vbNewLine
            sSQL &= "	,PNOTESTATUS.NumField1 AS SupportNotesStatusEnum" & vbNewLine
            sSQL &= "	,PTASKSTATUS.Code AS SupportTaskStatusCode" & vbNewLine
            sSQL &= "	,PTASKSTATUS.Description AS SupportTaskStatusDesc" & vbNewLine
            sSQL &= "	,PTASKSTATUS.NumField1 AS SupportTaskStatusEnum " & vbNewLine
            sSQL &= "	,SN.[TxnDate]" & vbNewLine
            sSQL &= "	,SN.[TxnTime]" & vbNewLine
            sSQL &= "	,SN.[EnteredDate]" & vbNewLine
            sSQL &= "	,SN.[EstCompDate]" & vbNewLine
            sSQL &= "	,SN.[CompletedDate]" & vbNewLine
            sSQL &= "	,SN.[DebtorID]" & vbNewLine
            sSQL &= "	,SN.[AllocatedToID]" & vbNewLine
            sSQL &= "	,SN.[FollowUpByID]" & vbNewLine
            sSQL &= "	,SN.[Contact]" & vbNewLine
            sSQL &= "	,SN.[ReportedBy]" & vbNewLine
            sSQL &= "	,SN.[NoteDescription]" & vbNewLine
            sSQL &= "	,SN.[FollowUpDescription]" & vbNewLine
            sSQL &= "	,SN.[CategoryID]" & vbNewLine
            sSQL &= "	,SN.[PriorityID]" & vbNewLine
            sSQL &= "	,SN.[CodeID]" & vbNewLine
            sSQL &= "	,SN.[FixDetail]" & vbNewLine
            sSQL &= "	,SN.[StatusID]" & vbNewLine
            sSQL &= "	,SN.[FinStatusID]" & vbNewLine
            sSQL &= "	,SN.[FollowupDate]" & vbNewLine
            sSQL &= "	,SN.[CreatedDateTime]" & vbNewLine
            sSQL &= "	,SN.[LastUpdated]" & vbNewLine
            sSQL &= "	,SN.[CreatedByUserID]" & vbNewLine
            sSQL &= "	,SN.[LastUpdatedByUserID]" & vbNewLine
            sSQL &= "	,SN.[ProgressionStatusID]" & vbNewLine
            sSQL &= "	,SN.[SupplierID]" & vbNewLine
            sSQL &= "	,SN.[ClassID]" & vbNewLine
            sSQL &= "	,SN.[SupplierContact]" & vbNewLine
            sSQL &= "    ,SN.NumRemindersSent AS NoteNumRemindersSent" & vbNewLine
            sSQL &= "    ,SN.LastReminderSent AS NoteLastReminderSent" & vbNewLine
            ' The days-since-last-reminder columns are returned but not read by
            ' FindSupportIssuesThatNeedReminders, which tests only the reminder counts.
            sSQL &= "    ,ISNULL(DATEDIFF(d,SN.LastReminderSent,GETDATE()),0) AS DaysSinceNoteLastReminderSent" & vbNewLine
            sSQL &= "    ,ST.NumRemindersSent AS TaskNumRemindersSent" & vbNewLine
            sSQL &= "    ,ST.LastReminderSent AS TaskLastReminderSent" & vbNewLine
            sSQL &= "    ,ISNULL(DATEDIFF(d,ST.LastReminderSent,GETDATE()),0) AS DaysSinceTaskLastReminderSent" & vbNewLine
            sSQL &= "  FROM [Support_Notes] SN" & vbNewLine
            ' The LEFT JOIN keeps notes with no tasks, giving NULL task columns; a note with n
            ' tasks gives n rows.
            sSQL &= "  LEFT JOIN SupportTask ST ON ST.SupportNotesID = SN.ID" & vbNewLine
            sSQL &= "  LEFT JOIN Param PNOTESTATUS ON PNOTESTATUS.Param = 'SUPPORT_STATUS' AND PNOTESTATUS.ID = SN.StatusID   " & vbNewLine
            sSQL &= "  LEFT JOIN Param PTASKSTATUS ON PTASKSTATUS.Param = 'SUPPORT_TASK_STATUS' AND PTASKSTATUS.ID = ST.StatusID   " & vbNewLine
            sSQL &= "  WHERE " & vbNewLine
            ' A note whose status has no matching Param row has a NULL NumField1, and NULL NOT IN
            ' (...) is not true, so such notes are excluded as well.
            sSQL &= "	PNOTESTATUS.NumField1 NOT IN (14,16) /* Not CANCELED, CLOSED  */" & vbNewLine
            sSQL &= ") AS CurrentSupportTasks  " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= "(" & vbNewLine
            ' A row is kept if its note qualifies or its task qualifies, so a kept row can carry a
            ' note or task that does not qualify; the caller tests both again. The "= 0" tests
            ' also exclude NULL counts.
            sSQL &= "	( SupportNoteFollowUpOverDueDays > 0" & vbNewLine
            sSQL &= "	OR" & vbNewLine
            sSQL &= "	SupportNoteEstCompleteOverDueDays > 0 ) " & vbNewLine
            sSQL &= "	AND " & vbNewLine
            sSQL &= "	NoteNumRemindersSent = 0 " & vbNewLine
            sSQL &= ")" & vbNewLine
            sSQL &= "  OR " & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= "	SupportTaskFollowUpOverDueDays > 0" & vbNewLine
            sSQL &= "	AND " & vbNewLine
            sSQL &= "	TaskNumRemindersSent = 0 " & vbNewLine
            sSQL &= ")" & vbNewLine
            ' Sorting by note then task keeps all rows of one note together.
            sSQL &= " ORDER BY SupportNotesID, SupportTaskID " & vbNewLine

            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sends one email per task in the dictionary, using the mail server and default addresses read
    ''' once here. A failed task does not stop the others. The result is True only if every send
    ''' returned True, which includes an empty dictionary.
    ''' </summary>
    Private Shared Function SendTaskEmail(ByVal sSupportNo As String, ByVal sSupportDescription As String, ByVal dicSupportTasks As Generic.Dictionary(Of Long, LANTAVIA.Entities.cls_SupportTask), ByVal typConnection As IConnectionVars) As Boolean
        SendTaskEmail = False
        Try
            Dim blnAllEmailsSuccess As Boolean = True
            Dim sMailServer As String = "", sEmailSender As String = "", sEmailReceiver As String = ""

            Dim lEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            ' In this EMAIL_SETUP row, Description holds the default sender, TextField1 the mail
            ' server and TextField2 the default receiver. The other send methods read the same
            ' fields.
            Dim typParam As LANTAVIA.Entities.cls_Param = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", LANTAVIA.Enums.SearchParam_SortByTypes.ID, lEmailType)

            sEmailSender = typParam.Description
            sMailServer = typParam.TextField1
            sEmailReceiver = typParam.TextField2

            For Each typKey As Long In dicSupportTasks.Keys
                If Not SendIndividualTaskEmail(dicSupportTasks(typKey), sSupportNo, sSupportDescription, sMailServer, sEmailSender, sEmailReceiver, typConnection) Then
                    blnAllEmailsSuccess = False
                End If
            Next

            SendTaskEmail = blnAllEmailsSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Emails one task from the logged-in user to the user in AssignedTo. If either address is
    ''' blank, it falls back to the default only when the user agrees. Returns False if a fallback
    ''' is declined or an exception occurs; otherwise it returns the SendMail result.
    ''' </summary>
    Private Shared Function SendIndividualTaskEmail(ByVal typSupportTask As LANTAVIA.Entities.cls_SupportTask, ByVal sSupportNo As String, ByVal sSupportDescription As String, ByVal sMailServer As String,
                                ByVal sEmailSender_Default As String, ByVal sEmailReceiver_Default As String, ByVal typConnection As IConnectionVars) As Boolean
        SendIndividualTaskEmail = False
        Try


            Dim typTaskAllocatedToUser As New LANTAVIA.Entities.cls_User
            Dim sEmailSender As String = "", sEmailReceiver As String = ""
            Dim sEmailTitle As String = "", sEmailBody As String = "", sEmailAllocateTo As String = ""

            Dim typUser As LANTAVIA.Entities.cls_User = clsUser.GetUser(typConnection.chlHandler.UserID, typConnection)
            Call clsUser.LoadUserDetail(typTaskAllocatedToUser, New LANTAVIA.Entities.cls_SearchUser_OptionTypes() With {.SearchKey = typSupportTask.AssignedTo, .SearchType = LANTAVIA.Enums.SearchUser_Types.UserID}, typConnection)

            sEmailReceiver = typTaskAllocatedToUser.Email
            sEmailSender = typUser.Email
            ' A blank or whitespace-only address opens a Yes/No prompt that offers the default.
            ' Answering No exits with False before anything is sent; the receiver is checked only
            ' after the sender passes.
            If sEmailSender.Trim = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", sEmailSender_Default),
                                                          MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    sEmailSender = sEmailSender_Default
                Else
                    Exit Function
                End If
            End If
            If sEmailReceiver.Trim = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", sEmailReceiver_Default),
                                                          MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    sEmailReceiver = sEmailReceiver_Default
                Else
                    Exit Function
                End If
            End If

            sEmailTitle = typConnection.chlHandler.GetMLMessage("frmSupport_9", sSupportNo)
            ' The ML message and the description are joined with vbNewLine, but the task fields
            ' below are joined with <br> tags, and Detail has its own line breaks turned into
            ' <br>.
            sEmailBody = typConnection.chlHandler.GetMLMessage("frmSupport_10", sSupportNo) & vbNewLine & sSupportDescription

            With typSupportTask
                sEmailBody &= "<br><br>Task Code: " & typSupportTask._TaskCode_Code
                sEmailBody &= "<br>Progression: " & typSupportTask._ProgressionDescription
                sEmailBody &= "<br>Assigned To: " & clsUser.GetUser(typSupportTask.AssignedTo, typConnection).Name
                sEmailBody &= "<br>Status: " & typSupportTask._StatusCode
                sEmailBody &= "<br>Detail:"
                sEmailBody &= "<br>---------------------------------------------------------------"
                sEmailBody &= "<br>" & typSupportTask.Detail.Replace(vbNewLine, "<br>")
                sEmailBody &= "<br>---------------------------------------------------------------"
                ' Each date is added only if ValidDate accepts it, printed day first as two-digit
                ' day, two-digit month and four-digit year.
                If gcmlFunction.ValidDate(.FollowUpDate) Then sEmailBody &= "<br>Follow Up Date: " & .FollowUpDate.ToString("dd/MM/yyyy")
                If gcmlFunction.ValidDate(.CompletionDate_Estimation) Then sEmailBody &= "<br>Est. Completion Date: " & .CompletionDate_Estimation.ToString("dd/MM/yyyy")
                If gcmlFunction.ValidDate(.CompletionDate) Then sEmailBody &= "<br>Completion Date: " & .CompletionDate.ToString("dd/MM/yyyy")
            End With

            'Sending the email
            sEmailAllocateTo = clsUser.GetUser(typSupportTask.AssignedTo, typConnection).Email

            ' A new clsMail is created for each task, using the server read once in SendTaskEmail.
            Dim chlMailHandler As New CentralHandlerLibrary.clsMail(sMailServer)

            ' The fifth argument joins the default sender and the assignee's address, looked up
            ' again by AssignedTo, with a semicolon.
            SendIndividualTaskEmail = chlMailHandler.SendMail(sEmailTitle, sEmailBody, sEmailSender, sEmailReceiver, sEmailSender_Default & ";" & sEmailAllocateTo, "", True, Nothing)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sends each pair as one email with the same title: Key is the receiver, Value the body.
    ''' Returns False for an empty list, when the user declines the default sender, or on error;
    ''' otherwise True once every message with a receiver has been passed to SendMail, whose
    ''' results are not checked.
    ''' </summary>
    Public Shared Function SendIndividualEmails(ByVal sSupportNo As String, ByVal lstEmailsToSend As List(Of KeyValuePair(Of String, String)), ByVal typConnection As IConnectionVars) As Boolean
        Try

            Dim sEmailSender As String = "", sEmailTitle As String, sMailServer As String = "", sEmailReceiver As String = ""

            ' The title is built once and shared by every message in the list.
            sEmailTitle = typConnection.chlHandler.GetMLMessage("frmSupport_9", sSupportNo)

            If lstEmailsToSend.Count > 0 Then
                Dim typUser As LANTAVIA.Entities.cls_User = clsUser.GetUser(typConnection.chlHandler.UserID, typConnection)
                Dim lEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
                ' Only the mail server is read here. The default sender and receiver come through
                ' the ShouldSend functions, each of which does its own parameter lookup and
                ' prompt.
                sMailServer = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", LANTAVIA.Enums.SearchParam_SortByTypes.ID, lEmailType).TextField1

                sEmailSender = typUser.Email
                ' Only an exactly empty address leads to the sender prompt here; an address of
                ' only spaces is used as it is.
                If sEmailSender = "" Then
                    sEmailSender = ShouldSendFromDefaultEmailAddress(typUser, typConnection)
                    If sEmailSender = "" Then Exit Function
                End If

                Dim mailHandler As New CentralHandlerLibrary.clsMail(sMailServer)
                For Each cEmail In lstEmailsToSend
                    sEmailReceiver = cEmail.Key
                    ' In testing mode an empty key is not prompted for, because the message goes
                    ' to clsTestingMode.Email.Receiver. Otherwise the prompt repeats for every
                    ' message with an empty key, so three such messages mean three prompts.
                    If sEmailReceiver = "" And Not clsTestingMode.TestingMode Then
                        sEmailReceiver = ShouldSendToDefaultEmailAddress(typUser, typConnection)
                        ' Declining skips only this message; the rest are still sent, and the
                        ' function still returns True.
                        If sEmailReceiver = "" Then Continue For
                    End If
                    If Not clsTestingMode.TestingMode Then
                        mailHandler.SendMail(sEmailTitle, cEmail.Value, sEmailSender, sEmailReceiver, "", "", True, Nothing)
                    Else
                        mailHandler.SendMail(sEmailTitle, cEmail.Value, sEmailSender, clsTestingMode.Email.Receiver, "", "", True, Nothing)
                    End If
                Next
                mailHandler = Nothing

                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Asks whether to use the default receiver, TextField2 of the EMAIL_SETUP row, and returns it
    ''' on Yes. On No or on an exception it returns "", which SendIndividualEmails treats as
    ''' declined.
    ''' </summary>
    Public Shared Function ShouldSendToDefaultEmailAddress(ByVal typUser As LANTAVIA.Entities.cls_User, ByVal typConnection As IConnectionVars) As String
        ShouldSendToDefaultEmailAddress = ""
        Try
            Dim sEmailReceiver_default As String = ""
            Dim lEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            sEmailReceiver_default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", LANTAVIA.Enums.SearchParam_SortByTypes.ID, lEmailType).TextField2
            Dim sEmailReceiver As String = typUser.Email
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", sEmailReceiver_default),
                                                          MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                sEmailReceiver = sEmailReceiver_default
                Return sEmailReceiver
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Asks whether to use the default sender, the Description of the EMAIL_SETUP row, through
    ''' message frmSupport_7, and returns it on Yes. On No or on an exception it returns "", and
    ''' SendIndividualEmails then stops without sending.
    ''' </summary>
    Public Shared Function ShouldSendFromDefaultEmailAddress(ByVal typUser As LANTAVIA.Entities.cls_User, ByVal typConnection As IConnectionVars) As String
        ShouldSendFromDefaultEmailAddress = ""
        Try
            Dim sEmailSender_default As String = ""
            Dim lEmailType As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            sEmailSender_default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", LANTAVIA.Enums.SearchParam_SortByTypes.ID, lEmailType).Description

            Dim sEmailSender As String = typUser.Email
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", sEmailSender_default),
                                                          MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                sEmailSender = sEmailSender_default
                Return sEmailSender
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
