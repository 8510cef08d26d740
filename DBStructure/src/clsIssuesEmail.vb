' Finds open and in-progress support issues and tasks whose dates have passed and emails a
' reminder for each one. It also offers helpers that send task and ad-hoc support emails.
' FindIssuesAndTasksThatAreOverdue runs the query built by Get_SQL_OverdueIssuesAndTasks and
' reduces the rows to two lists of clsNoteTasks, one of overdue notes and one of overdue tasks. It
' sends each item through clsEmailLog.SupportNote.EmailSupportReminder and gathers a text summary
' in the caller's ByRef string. The sending helpers take the EMAILING_TYPE parameter to pick an
' EMAIL_SETUP parameter row and use its fields as fallback addresses, asking the user with a
' Yes/No message before using one. Errors go to chlHandler.Err_Handler, and the functions return
' False or an empty string instead of throwing.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Holds only Shared functions plus a private record class, so nothing is kept between calls; each
''' call reads the database and the email setup parameters again.
''' </summary>
Public Class clsIssuesEmail

    ''' <summary>
    ''' This will return all overdue issues
    ''' </summary>
    Public Shared Function FindIssuesAndTasksThatAreOverdue(ByRef sListOfIssueNumbers As String, ByVal typConnection As IConnectionVars) As Boolean
        ' The result is True when the query returns no rows, and also when rows were processed,
        ' even if some emails failed. sListOfIssueNumbers is cleared only when rows exist, so on
        ' the empty or error paths the caller's value is left as it was.
        Dim blnSuccess As Boolean = False
        Try
            Dim sSQL As String = String.Empty
            Dim sListOfEmailsSent As String = String.Empty
            Dim sMLStringToken As String = ""
            Dim dtToday As Date = Now()
            Dim dsSearch As DataSet
            Dim eReturnValue As TrueFalseErrorType
            Dim aNoteTasksList As New List(Of clsNoteTasks)
            Dim aNoteIDList As New List(Of Long)
            Dim aTaskIDList As New List(Of Long)
            Dim aNoteTasksThatOnlyHaveATaskList As New List(Of clsNoteTasks)

            'Looks up for all issues where either
            'Support Note Estimated Complete Date is x days overdue
            'OR
            'Support Task Follow Up Date is x days overdue
            sSQL = Get_SQL_OverdueIssuesAndTasks(typConnection)
            ' The SQL is whatever Get_SQL_OverdueIssuesAndTasks returned, which after an exception
            ' there is a LogCriticalError call instead of the query.
            dsSearch = typConnection.dbcConnector.GetDataSet(sSQL)
            eReturnValue = typConnection.dbcConnector.DatasetIsEmpty(dsSearch)
            ' DatasetIsEmpty gives three outcomes. False means rows came back and are processed
            ' below. True means no issue or task is overdue, which counts as success. The error
            ' case reports the connector's stored exception.
            Select Case eReturnValue
                Case TrueFalseErrorType.Error_has_Occurred
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    blnSuccess = False
                Case TrueFalseErrorType.False
                    'First find ALL issues notes for emailing that are overdue
                    Dim drvSearch As DataView = dsSearch.Tables(0).DefaultView
                    sListOfIssueNumbers = String.Empty
                    aNoteTasksList.Clear()
                    aNoteIDList.Clear()
                    ' A note with several tasks appears on several rows because of the task LEFT
                    ' JOIN, so aNoteIDList keeps one entry per note. For example, note 10 with
                    ' tasks 5 and 6 gives two rows, and only the first adds note 10.
                    For Each drv As DataRowView In drvSearch
                        If Not aNoteIDList.Contains(drv.Item("SupportNotesID")) Then
                            ' This is the day count since EstCompDate, and it is 0 when
                            ' EstCompDate is null. A note with no estimate is therefore never
                            ' emailed as an overdue issue here; it is in the result set only
                            ' because one of its tasks is overdue.
                            If drv.Item("SupportNoteEstCompleteOverDueDays") > 0 Then
                                Dim NoteTask As New clsNoteTasks
                                NoteTask.TxnNo = drv.Item("TxnNo")
                                NoteTask.NoteID = drv.Item("SupportNotesID")
                                NoteTask.NoteDesc = drv.Item("NoteDescription")
                                NoteTask.OwnerOfIssueOrTask = drv.Item("AllocatedToIssueName").ToString
                                NoteTask.IncidentNumber = drv.Item("IncidentNumber").ToString
                                aNoteTasksList.Add(NoteTask)
                                aNoteIDList.Add(NoteTask.NoteID)
                            End If
                        End If
                    Next

                    'Then find ALL Tasks associated with Issues that are not yet overdue for Est Complete Date
                    aNoteTasksThatOnlyHaveATaskList.Clear()
                    aTaskIDList.Clear()
                    ' The second pass walks the same rows and picks out tasks whose own follow-up
                    ' date is overdue, whether or not their note was added in the first pass. An
                    ' issue and each of its tasks can therefore all get separate reminders.
                    For Each drv As DataRowView In drvSearch
                        ' On a note without tasks the LEFT JOIN leaves SupportTaskID null, so
                        ' ToString gives an empty string and Val turns it into 0. The check below
                        ' treats 0 as "this row has no task".
                        Dim lngTaskID As Long = Val(drv.Item("SupportTaskID").ToString)
                        If lngTaskID <> 0 Then
                            ' Task IDs are deduplicated because extra joined rows, such as several
                            ' incident details for one note, can repeat the same task.
                            If Not aTaskIDList.Contains(lngTaskID) Then
                                ' The follow-up day count is 0 when FollowUpDate is null or the
                                ' row has no task, so such rows never qualify.
                                If drv.Item("SupportTaskFollowUpOverDueDays") > 0 Then
                                    Dim NoteTask As New clsNoteTasks
                                    NoteTask.TxnNo = drv.Item("TxnNo")
                                    NoteTask.NoteID = drv.Item("SupportNotesID")
                                    NoteTask.TaskID = lngTaskID
                                    NoteTask.TaskDetail = drv.Item("SupportTaskDetail")
                                    NoteTask.OwnerOfIssueOrTask = drv.Item("AssignedToTaskName").ToString
                                    NoteTask.TaskCode = drv.Item("TaskCode").ToString
                                    NoteTask.IncidentNumber = drv.Item("IncidentNumber").ToString
                                    aNoteTasksThatOnlyHaveATaskList.Add(NoteTask)
                                    aTaskIDList.Add(NoteTask.TaskID)
                                End If
                            End If
                        End If
                    Next
                    ' The Using block keeps one SupportNote email logger open for both loops and
                    ' disposes it after the last reminder.
                    Using clsEmail As New clsEmailLog.SupportNote(typConnection)
                        For Each ntsk As clsNoteTasks In aNoteTasksList
                            Dim sEmailMessage As String = ""
                            ' The body is built as HTML, with <br> tags between lines.
                            sEmailMessage &= "<br>***Overdue Issue***"
                            sEmailMessage &= "<br>Issue No: " & ntsk.TxnNo
                            sEmailMessage &= "<br>Incident Number: " & ntsk.IncidentNumber
                            sEmailMessage &= "<br>Allocated To: " & ntsk.OwnerOfIssueOrTask
                            sEmailMessage &= "<br>Description of Issue,"
                            sEmailMessage &= "<br>---------------------------------------------------------------"
                            sEmailMessage &= "<br>" & ntsk.NoteDesc
                            sEmailMessage &= "<br>---------------------------------------------------------------"

                            ' A task ID of 0 marks an issue-level reminder. blnSuccess is
                            ' overwritten for each email, so a failed send only leaves that issue
                            ' out of the summary.
                            blnSuccess = clsEmail.EmailSupportReminder(ntsk.NoteID, 0, ntsk.TxnNo, sEmailMessage)
                            If blnSuccess Then
                                ' The separator goes only between entries. Two successful sends
                                ' give "Issue Note: A ..." then a new line, then "Issue Note: B
                                ' ...".
                                If sListOfIssueNumbers <> "" Then
                                    sListOfIssueNumbers &= vbNewLine
                                End If
                                sListOfIssueNumbers &= "Issue Note: " & ntsk.TxnNo & " Issue Description: " & ntsk.NoteDesc
                            End If
                        Next

                        For Each ntsk As clsNoteTasks In aNoteTasksThatOnlyHaveATaskList
                            Dim sEmailMessage As String = ""
                            sEmailMessage &= "<br>***Overdue Task***"
                            sEmailMessage &= "<br>Issue No: " & ntsk.TxnNo
                            sEmailMessage &= "<br>Incident Number: " & ntsk.IncidentNumber
                            sEmailMessage &= "<br>Assigned To: " & ntsk.OwnerOfIssueOrTask
                            sEmailMessage &= "<br>Task Code: " & ntsk.TaskCode
                            sEmailMessage &= "<br>Detail of Task,"
                            sEmailMessage &= "<br>---------------------------------------------------------------"
                            sEmailMessage &= "<br>" & ntsk.TaskDetail
                            sEmailMessage &= "<br>---------------------------------------------------------------"
                            ' Passing the real TaskID ties this reminder to the task rather than
                            ' to the whole issue.
                            blnSuccess = clsEmail.EmailSupportReminder(ntsk.NoteID, ntsk.TaskID, ntsk.TxnNo, sEmailMessage)
                            If blnSuccess Then
                                If sListOfIssueNumbers <> "" Then
                                    sListOfIssueNumbers &= vbNewLine
                                End If
                                sListOfIssueNumbers &= "Issue Note: " & ntsk.TxnNo & " Task Detail: " & ntsk.TaskDetail.ToString
                            End If
                        Next

                    End Using

                    ' The overall result is set to True once both loops finish, whatever the
                    ' individual EmailSupportReminder calls returned.
                    blnSuccess = True
                Case TrueFalseErrorType.True
                    blnSuccess = True
            End Select
        Catch ex As Exception
            ' After an exception, the function returns whatever blnSuccess last held. That can be
            ' the result of the last email attempted before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Builds the T-SQL text as one string. After an exception it returns a LogCriticalError call
    ''' carrying the method name, and that call is what the caller then executes.
    ''' </summary>
    Private Shared Function Get_SQL_OverdueIssuesAndTasks(ByVal typConnection As IConnectionVars) As String
        Dim sRet As String = String.Empty
        Try
            'Looks up for all issues where either
            'Support Note Estimated Complete Date is x days overdue
            'OR
            'Support Task Follow Up Date is x days overdue
            sRet = "DECLARE @StatusOpen INT " & vbNewLine

            sRet &= " DECLARE @StatusInProgress INT " & vbNewLine
            sRet &= vbNewLine

            sRet &= " SET @StatusOpen = (Select ID FROM PARAM WHERE PARAM = 'SUPPORT_STATUS' AND Code = 'Open') " & vbNewLine
            sRet &= " SET @StatusInProgress = (Select ID FROM PARAM WHERE PARAM = 'SUPPORT_STATUS' AND Code = 'In Progress') " & vbNewLine
            sRet &= vbNewLine

            sRet &= vbNewLine
            ' The query is wrapped in a derived table because SQL Server cannot refer to SELECT
            ' aliases such as SupportNoteEstCompleteOverDueDays in the WHERE at the same level.
            ' The outer query can filter on them.
            sRet &= " SELECT * FROM " & vbNewLine
            sRet &= " ( " & vbNewLine
            sRet &= " SELECT"
            sRet &= vbNewLine & " SN.[TxnNo] "
            sRet &= vbNewLine & " ,SN.[Detail] AS SupportNoteDetail "
            sRet &= vbNewLine & " ,ST.Detail AS SupportTaskDetail "
            sRet &= vbNewLine & " ,ST.FollowUpDate AS SupportTaskFollowupDate "
            ' DATEDIFF with d counts midnight boundaries from the date to now, so it is positive
            ' only for past dates; a follow-up date of yesterday gives 1. ISNULL turns a missing
            ' date into 0, which fails the outer "> 0" test.
            sRet &= vbNewLine & " ,ISNULL(DATEDIFF(d,ST.[FollowUpDate],GETDATE()),0) AS SupportTaskFollowUpOverDueDays "
            sRet &= vbNewLine & " ,ISNULL(DATEDIFF(d,SN.[EstCompDate],GETDATE()),0) AS SupportNoteEstCompleteOverDueDays "
            sRet &= vbNewLine & " ,SN.[ID] AS SupportNotesID "
            sRet &= vbNewLine & " ,ST.ID AS SupportTaskID "
            sRet &= vbNewLine & " ,PNOTESTATUS.Code AS SupportNotesStatusCode "
            sRet &= vbNewLine & " ,PNOTESTATUS.Description AS SupportNotesStatusDesc "
            sRet &= vbNewLine & " ,PNOTESTATUS.NumField1 AS SupportNotesStatusEnum "
            sRet &= vbNewLine & " ,PTASKSTATUS.Code AS SupportTaskStatusCode "
            sRet &= vbNewLine & " ,PTASKSTATUS.Description AS SupportTaskStatusDesc "
            sRet &= vbNewLine & " ,PTASKSTATUS.NumField1 AS SupportTaskStatusEnum"
            sRet &= vbNewLine & " ,SN.[TxnDate] "
            sRet &= vbNewLine & " ,SN.[TxnTime] "
            sRet &= vbNewLine & " ,SN.[EnteredDate] "
            sRet &= vbNewLine & " ,SN.[EstCompDate] "
            sRet &= vbNewLine & " ,SN.[CompletedDate] "
            sRet &= vbNewLine & " ,SN.[DebtorID] "
            sRet &= vbNewLine & " ,SN.[AllocatedToID] "
            sRet &= vbNewLine & " ,SN.[FollowUpByID] "
            sRet &= vbNewLine & " ,SN.[Contact] "
            sRet &= vbNewLine & " ,SN.[ReportedBy] "
            sRet &= vbNewLine & " ,SN.[NoteDescription] "
            sRet &= vbNewLine & " ,SN.[FollowUpDescription] "
            sRet &= vbNewLine & " ,SN.[CategoryID] "
            sRet &= vbNewLine & " ,SN.[PriorityID] "
            sRet &= vbNewLine & " ,SN.[CodeID] "
            sRet &= vbNewLine & " ,SN.[FixDetail] "
            sRet &= vbNewLine & " ,SN.[StatusID] "
            sRet &= vbNewLine & " ,SN.[FinStatusID] "
            sRet &= vbNewLine & " ,SN.[FollowupDate] "
            sRet &= vbNewLine & " ,SN.[CreatedDateTime] "
            sRet &= vbNewLine & " ,SN.[LastUpdated] "
            sRet &= vbNewLine & " ,SN.[CreatedByUserID] "
            sRet &= vbNewLine & " ,SN.[LastUpdatedByUserID] "
            sRet &= vbNewLine & " ,SN.[ProgressionStatusID] "
            sRet &= vbNewLine & " ,SN.[SupplierID] "
            sRet &= vbNewLine & " ,SN.[ClassID] "
            sRet &= vbNewLine & " ,SN.[SupplierContact] "
            ' The reminder counts and days since the last reminder are returned along with the
            ' other columns. The caller reads only the columns it copies into clsNoteTasks.
            sRet &= vbNewLine & " ,SN.NumRemindersSent AS NoteNumRemindersSent "
            sRet &= vbNewLine & " ,SN.LastReminderSent AS NoteLastReminderSent "
            sRet &= vbNewLine & " ,ISNULL(DATEDIFF(d,SN.LastReminderSent,GETDATE()),0) AS DaysSinceNoteLastReminderSent "
            sRet &= vbNewLine & " ,ST.NumRemindersSent AS TaskNumRemindersSent "
            sRet &= vbNewLine & " ,ST.LastReminderSent AS TaskLastReminderSent "
            sRet &= vbNewLine & " ,ISNULL(DATEDIFF(d,ST.LastReminderSent,GETDATE()),0) AS DaysSinceTaskLastReminderSent "
            sRet &= vbNewLine & " ,AssignedTo.Name AS AssignedToTaskName "
            sRet &= vbNewLine & " ,AllocatedTo.Name AS AllocatedToIssueName"
            sRet &= vbNewLine & " ,TaskCode.Code AS TaskCode"
            sRet &= vbNewLine & " ,IncidentDetail.IncidentNumber"
            sRet &= vbNewLine & " FROM [Support_Notes] SN "
            ' The LEFT JOIN gives one row per task, and a single row with null task columns for a
            ' note that has no tasks.
            sRet &= vbNewLine & " LEFT JOIN SupportTask ST ON ST.SupportNotesID = SN.ID "
            ' The note status join is limited to SUPPORT_STATUS rows. Because the inner WHERE
            ' tests PNOTESTATUS.ID, a note whose status is not found there drops out.
            sRet &= vbNewLine & " LEFT JOIN Param PNOTESTATUS ON PNOTESTATUS.Param = 'SUPPORT_STATUS' AND PNOTESTATUS.ID = SN.StatusID"
            sRet &= vbNewLine & " LEFT JOIN Param PTASKSTATUS ON PTASKSTATUS.Param = 'SUPPORT_TASK_STATUS' AND PTASKSTATUS.ID = ST.StatusID"
            sRet &= vbNewLine & " LEFT JOIN [USER] AssignedTo ON AssignedTo.ID = ST.AssignedTo"
            sRet &= vbNewLine & " LEFT JOIN [USER] AllocatedTo ON AllocatedTo.ID = SN.[AllocatedToID]"
            ' The task code is matched against Param by ID alone, with no Param type condition.
            sRet &= vbNewLine & " LEFT JOIN Param TaskCode ON TaskCode.ID = ST.CodeID"
            ' More than one incident-detail row per note multiplies the rows. The caller removes
            ' the duplicates by note and task ID.
            sRet &= vbNewLine & " LEFT JOIN [SupportIncidentDetail] IncidentDetail ON IncidentDetail.[SupportNotesID] = SN.ID"
            sRet &= vbNewLine & " WHERE"
            ' Only the note's status is filtered. Task status is selected but not tested, so any
            ' task on an open or in-progress note counts once its follow-up date has passed.
            sRet &= vbNewLine & " PNOTESTATUS.ID IN (@StatusOpen,@StatusInProgress) --AND SN.CodeID IN (6744) /* Open Or In Progress */ "
            sRet &= vbNewLine & " ) AS CurrentSupportTasks "
            sRet &= vbNewLine & "WHERE"
            sRet &= vbNewLine & " ( "
            ' A row is kept when either its note estimate or its task follow-up is overdue. The
            ' caller then checks each count separately to decide which kind of reminder to send.
            sRet &= vbNewLine & " SupportNoteEstCompleteOverDueDays > 0"
            sRet &= vbNewLine & " ) "
            sRet &= vbNewLine & " OR"
            sRet &= vbNewLine & " ( "
            sRet &= vbNewLine & " SupportTaskFollowUpOverDueDays > 0 "
            sRet &= vbNewLine & " ) "
            ' Rows are grouped by note, with its tasks in ID order.
            sRet &= vbNewLine & "ORDER BY SupportNotesID, SupportTaskID"
            sRet &= vbNewLine & " "
        Catch ex As Exception
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRet
    End Function

#Region "Sending support Emails"
    Private Shared Function SendTaskEmail(sSupportNo As String, sSupportDescription As String, dicSupportTasks As Dictionary(Of Long, cls_SupportTask), typConnection As IConnectionVars) As Boolean
        Dim blnRet As Boolean = False
        Try
            ' Any task that fails sets this to False, but the loop still tries to send every
            ' remaining task.
            Dim blnAllEmailsSuccess As Boolean = True 'So if there is no supporttask records, return a true

            Dim sEmailSender_Default As String = ""
            Dim sEmailReceived_Default As String = ""
            Dim sEmailAddress_Default As String = ""

            Dim lngEMAIL_SETUP As Long

            ' The EMAILING_TYPE lookup gives the ID of the EMAIL_SETUP row whose fields are used
            ' as defaults below.
            lngEMAIL_SETUP = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)

            ' If GetParamClass returns Nothing, the next line throws. The Catch then reports it
            ' and the function returns False without sending anything.
            Dim prmRet As cls_Param = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.SortByIDNum, lngEMAIL_SETUP)

            ' Description, TextField1 and TextField2 of the setup row become the three default
            ' values passed to each task email.
            sEmailAddress_Default = prmRet.Description
            sEmailSender_Default = prmRet.TextField1
            sEmailReceived_Default = prmRet.TextField2

            For Each TaskID In dicSupportTasks.Keys
                Dim typSupportTask As cls_SupportTask = dicSupportTasks(TaskID)

                If Not SendIndividualTaskEmail(typSupportTask, sSupportNo, sSupportDescription, sEmailSender_Default, sEmailAddress_Default, sEmailReceived_Default, typConnection) Then
                    blnAllEmailsSuccess = False
                End If

            Next
            blnRet = blnAllEmailsSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function
    ''' <summary>
    ''' The sender is the logged-in user's email. The receiver is the email of the user found by
    ''' name from the task's AssignedTo. If either is blank, the user is asked whether to use the
    ''' default; answering No returns False and sends nothing.
    ''' </summary>
    Private Shared Function SendIndividualTaskEmail(ByVal typSupportTask As cls_SupportTask, ByVal sSupportNo As String, sSupportDescription As String, ByVal sMailServer As String, ByVal sEmailSender_Default As String, ByVal sEmailReceiver_Default As String, ByVal typConnection As IConnectionVars) As Boolean
        Dim blnRet As Boolean = False
        Try
            Dim clsAssignedUserDetail As New cls_User
            Dim CurrentUser As cls_User
            Dim sEmailSender As String = ""
            Dim sEmailReceiver As String = ""
            Dim sEmailSubject As String = ""
            Dim sEmailBody As String = ""

            CurrentUser = clsUser.GetUser(typConnection.chlHandler.UserID, typConnection)

            'Get assigned user data
            Dim lstSearchArgs As New cls_SearchUser_OptionTypes
            With lstSearchArgs
                .SearchKey = typSupportTask.AssignedTo
                .SearchType = SearchUser_Types.SearchUserName
            End With
            ' LoadUserDetail fills clsAssignedUserDetail in place. If no user matches, the
            ' receiver email stays as the empty cls_User leaves it, and the prompt below handles a
            ' blank value.
            clsUser.LoadUserDetail(clsAssignedUserDetail, lstSearchArgs, typConnection)

            'Get assigned UserEmail
            sEmailReceiver = clsAssignedUserDetail.Email
            sEmailSender = CurrentUser.Email

            'Email Sender
            If sEmailSender.Trim() = "" Then
                ' The message shows the default address inside the localized frmSupport_7 text.
                ' Only a Yes answer replaces the blank sender.
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", sEmailSender_Default), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    sEmailSender = sEmailSender_Default
                Else
                    ' Exit Try skips straight to Return, leaving blnRet False.
                    Exit Try
                End If
            End If

            'Email Receiver
            If sEmailReceiver.Trim() = "" Then
                If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", sEmailReceiver_Default), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    sEmailReceiver = sEmailReceiver_Default
                Else
                    Exit Try
                End If
            End If

            sEmailSubject = typConnection.chlHandler.GetMLMessage("frmSupport_9", sSupportNo) 'Issue No :"
            ' The localized heading and the plain-text description are joined with vbNewLine. The
            ' task lines added after them use <br>.
            sEmailBody = typConnection.chlHandler.GetMLMessage("frmSupport_10", sSupportNo) & vbNewLine & sSupportDescription

            With typSupportTask
                sEmailBody = sEmailBody & "<br><br>Task Code: " & ._TaskCode_Code
                sEmailBody = sEmailBody & "<br>Progression: " & ._ProgressionDescription
                sEmailBody = sEmailBody & "<br>Assigned To: " & clsUser.GetUser(.AssignedTo, typConnection).Name
                sEmailBody = sEmailBody & "<br>Status: " & ._StatusCode
                sEmailBody = sEmailBody & "<br>Detail:"
                sEmailBody = sEmailBody & "<br>---------------------------------------------------------------"
                ' Line breaks in the task detail are turned into <br> so they survive in the
                ' HTML-style body.
                sEmailBody = sEmailBody & "<br>" & typSupportTask.Detail.Replace(vbNewLine, "<br>")
                sEmailBody = sEmailBody & "<br>---------------------------------------------------------------"

                ' Each date line is added only when ValidDate accepts the value. The format is
                ' fixed as day/month/year, whatever the machine's culture.
                If gcmlFunction.ValidDate(.FollowUpDate) Then
                    sEmailBody = sEmailBody & "<br>Follow Up Date: " & .FollowUpDate.ToString("dd/MM/yyyy")
                End If

                If gcmlFunction.ValidDate(.CompletionDate_Estimation) Then
                    sEmailBody = sEmailBody & "<br>Est. Completion Date: " & .CompletionDate_Estimation.ToString("dd/MM/yyyy")
                End If

                If gcmlFunction.ValidDate(.CompletionDate) Then
                    sEmailBody = sEmailBody & "<br>Completion Date: " & .CompletionDate.ToString("dd/MM/yyyy")
                End If
            End With

            ' The assigned user is looked up again here to get the address that goes in the fifth
            ' SendMail argument.
            Dim sAssignedToEmail As String = clsUser.GetUser(typSupportTask.AssignedTo, typConnection).Email

            ' The fifth argument joins the default value and the assigned user's email with ";".
            ' blnRet is whatever SendMail returns.
            blnRet = New clsMail(sMailServer).SendMail(sEmailSubject, sEmailBody, sEmailSender, sEmailReceiver, sEmailSender_Default & ";" & sAssignedToEmail, "", True, Nothing)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function

#End Region

    ''' <summary>
    ''' Each pair's Key is the recipient address and its Value is the body, and every email shares
    ''' one subject built from sSupportNo. False comes back for an empty list, when no sender
    ''' address is chosen, or on an exception.
    ''' </summary>
    Public Shared Function SendIndividualEmails(sSupportNo As String, lstEmailsToSend As List(Of KeyValuePair(Of String, String)), typConnection As IConnectionVars) As Boolean
        Try
            Dim sEmailSender_Default As String = ""
            Dim sEmailSubject As String = typConnection.chlHandler.GetMLMessage("frmSupport_9", sSupportNo)

            ' An empty list leaves at once and falls through to Return False, before any user or
            ' parameter lookup.
            If lstEmailsToSend.Count < 1 Then Exit Try

            Dim lngEMAIL_SETUP As Long
            Dim CurrentUser As cls_User = clsUser.GetUser(typConnection.chlHandler.UserID, typConnection)
            lngEMAIL_SETUP = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            ' TextField1 of the EMAIL_SETUP row is passed to the clsMail constructor.
            sEmailSender_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.SortByIDNum, lngEMAIL_SETUP).TextField1

            Dim sEmailSender As String = CurrentUser.Email

            If sEmailSender = "" Then
                ' When the current user has no email, the user is asked whether to send from the
                ' default address. A blank answer means No, and nothing is sent.
                sEmailSender = clsSupportEmail.ShouldSendFromDefaultEmailAddress(CurrentUser, typConnection)
                If sEmailSender = "" Then
                    Exit Try
                End If
            End If
            ' A single clsMail instance is reused for every entry in the list.
            Dim clsMail As New clsMail(sEmailSender_Default)

            For Each kvp In lstEmailsToSend
                Dim sAssignedToEmail As String = kvp.Key
                ' A blank Key brings up the receiver prompt again for each such entry. Answering
                ' No skips only that entry.
                If sAssignedToEmail = "" Then sAssignedToEmail = ShouldSendToDefaultEmailAddress(CurrentUser, typConnection)
                If sAssignedToEmail <> "" Then clsMail.SendMail(sEmailSubject, kvp.Value, sEmailSender, sAssignedToEmail, "", "", True, Nothing)
            Next
            clsMail = Nothing

            ' True means every entry with an address was attempted; the SendMail results are not checked.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The result is TextField2 of the EMAIL_SETUP row when the user answers Yes to the
    ''' frmSupport_8 prompt, and an empty string on No or on error. The typUser email is read but
    ''' does not affect the result.
    ''' </summary>
    Public Shared Function ShouldSendToDefaultEmailAddress(typUser As cls_User, typConnection As IConnectionVars) As String
        Dim sRet As String = ""
        Try
            Dim sEmailSender As String = ""
            Dim sEmailReceived_Default As String = ""
            Dim lngEMAIL_SETUP As Long
            lngEMAIL_SETUP = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            sEmailReceived_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.SortByIDNum, lngEMAIL_SETUP).TextField2

            sEmailSender = typUser.Email

            'Email Receiver
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_8", sEmailReceived_Default), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                sRet = sEmailReceived_Default
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' The result is the Description field of the EMAIL_SETUP row when the user answers Yes to the
    ''' frmSupport_7 prompt, and an empty string otherwise. SendIndividualEmails uses that value as
    ''' the sender while building its clsMail from TextField1.
    ''' </summary>
    Public Shared Function ShouldSendFromDefaultEmailAddress(typUser As cls_User, typConnection As IConnectionVars) As String
        Dim sRet As String = ""
        Try
            Dim sEmailSender_Default As String = ""
            Dim lngEMAIL_SETUP As Long

            lngEMAIL_SETUP = clsParamVar.GetID(typConnection, "EMAILING_TYPE", 2, ReturnTypes.NumField1, False)
            sEmailSender_Default = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", SearchParam_SortByTypes.SortByIDNum, lngEMAIL_SETUP).Description

            Dim CurrentUser As String = typUser.Email
            'Email Sender
            If typConnection.chlHandler.MLMsg_Handler(typConnection.chlHandler.GetMLMessage("frmSupport_7", sEmailSender_Default), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                sRet = sEmailSender_Default
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' One record per reminder. Issue records set NoteDesc and leave TaskID at 0, with TaskDetail
    ''' and TaskCode unset. Task records set TaskID, TaskDetail and TaskCode and leave NoteDesc
    ''' unset.
    ''' </summary>
    Private Class clsNoteTasks
        Public NoteID As Long
        Public TaskID As Long
        Public TxnNo As String
        Public NoteDesc As String
        Public TaskDetail As String
        ''' <summary>
        ''' This holds the allocated-to name for an issue record and the assigned-to name for a task
        ''' record.
        ''' </summary>
        Public OwnerOfIssueOrTask As String
        Public TaskCode As String
        Public IncidentNumber As String
    End Class
End Class
