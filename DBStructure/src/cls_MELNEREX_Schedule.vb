' Runs scheduled DataWizard report and form tasks. ProcessMELNEREXSchedule reads due rows from
' TaskSchedule joined to TaskScheduleDayTime, or a single task by ReferenceID for a manual run.
' For each row it builds a task header, stamps the schedule through LogTask("start"/"end"/"skip"),
' emails and/or exports the document, and writes an outcome row through WriteProcessLog. LogTask
' and WriteProcessLog both act on the shared _typTaskHeader field, so CreateNewTaskHeader must run
' for a row before either is called. Errors are reported through the connection's handler rather
' than thrown to the caller.
Imports System.Reflection
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Data.SqlTypes
Imports DevExpress.XtraReports.UI
Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native

Imports LANTAVIA.Interfaces
Imports System.Reflection.Emit

Imports System.Drawing.Printing
Imports LANTAVIA

Imports DevExpress.XtraPrinting

Imports System.Diagnostics.Tracing

Imports Newtonsoft
Imports System.Net.Http
Imports FluentFTP

Public Class cls_MELNEREX_Schedule
    Implements IDisposable

    ''' <summary>
    ''' Supplies the database connector, parameter lookup and error handler used by every method; it
    ''' is set only in the constructor.
    ''' </summary>
    Private _typConnection As IConnectionVars

    ''' <summary>
    ''' Header for the row currently being processed; replaced on each loop iteration and read by
    ''' LogTask and WriteProcessLog.
    ''' </summary>
    Private _typTaskHeader As cls_TaskHeader

    Private _dteLastRun As Date

    Private disposedValue As Boolean
    ''' <summary>
    ''' With lOneTaskNowID &gt; 0, only the task whose ReferenceID matches is fetched (TOP 1), and
    ''' the time, day, enabled and recent-run filters and the missed-slot check are all bypassed.
    ''' </summary>
    Public Sub ProcessMELNEREXSchedule(Optional lOneTaskNowID As Long = 0)

        Try

            Dim dteTimeNow As Date = Now
            Dim iDayOfWeek As Integer = dteTimeNow.DayOfWeek
            Dim iSkipMinsIfRunMoreThanXMinsAgo As Integer = 180
            Dim iSkipMinsIfRunWithinXMinsAgo As Integer = 10

            Dim sSQL As String = ""
            Dim dsTaskSchedule As DataSet
            Dim sDeployOutputFileName As String = ""
            Dim typMELNEREXForm As cls_MELNEREX_Form
            Dim typMELNEREXReport As cls_MELNEREX_Report
            Dim dsDataSource As DataSet

            Dim sEmailBody As String = ""
            Dim bEmailNeeded As Boolean = False

            Dim dteEndDateForCheckingIfRunning As Date
            Dim dteTaskScheduleDateLastRunLessThanXMinsAgo As Date

            dteEndDateForCheckingIfRunning = Now.AddYears(-1)

            dteEndDateForCheckingIfRunning = DateTime.Now
            ' Cut-off for missed slots, 180 minutes back: at 14:00 this is 11:00.
            dteEndDateForCheckingIfRunning = dteEndDateForCheckingIfRunning.AddMinutes(iSkipMinsIfRunMoreThanXMinsAgo * -1)

            dteTaskScheduleDateLastRunLessThanXMinsAgo = DateTime.Now
            ' Cut-off for recent runs, 10 minutes back: at 14:00 this is 13:50.
            dteTaskScheduleDateLastRunLessThanXMinsAgo = dteTaskScheduleDateLastRunLessThanXMinsAgo.AddMinutes(iSkipMinsIfRunWithinXMinsAgo * -1)

            sSQL = "DECLARE @LastDayInMonth AS Int " & vbNewLine
            ' The inner DATEADD gives the first day of next month; one day earlier is the last day
            ' of this month, so on 30 April the flag is 1 and on 29 April it is 0.
            sSQL &= "SET @LastDayInMonth = (CASE WHEN DAY(GetDate()) = DAY(DATEADD (dd, -1, DATEADD(mm, DATEDIFF(mm, 0, GETDATE()) + 1, 0))) THEN 1 ELSE 0 END) " & vbNewLine

            sSQL &= "SELECT "
            If lOneTaskNowID > 0 Then sSQL &= " TOP 1 "
            sSQL &= " TaskScheduleID " & vbNewLine
            sSQL &= " , TaskSchedule.TaskType " & vbNewLine
            sSQL &= " , TaskSchedule.ReferenceID as MELNEREXObjectID " & vbNewLine
            sSQL &= " , TaskSchedule.Description " & vbNewLine
            ' Today's date (style 102) joined to the slot's TimeFrom (style 108), i.e. the time
            ' the slot was due today; used later for the missed-slot test.
            sSQL &= " , (CONVERT(varchar, GETDATE(),102) + ' ' + CONVERT(varchar,TaskScheduleDayTime.TimeFrom, 108)) as ShedDateTime "

            sSQL &= " FROM TaskScheduleDayTime" & vbNewLine
            ' Although this is a LEFT JOIN, the WHERE test on TaskSchedule.TaskType drops day/time
            ' rows with no matching schedule.
            sSQL &= " LEFT JOIN TaskSchedule ON TaskSchedule.ID=TaskScheduleDayTime.TaskScheduleID " & vbNewLine

            sSQL &= " WHERE TaskSchedule.TaskType in (" & 38 & ", " & 39 & ")" & vbNewLine

            If lOneTaskNowID = 0 Then
                ' Both the start and completion stamps must be older than 10 minutes (or null), so
                ' a task started or finished in the last 10 minutes is not fetched again.
                sSQL &= " AND (TaskSchedule.DateLastRun < " & _typConnection.dbcConnector.Date2SQL(dteTaskScheduleDateLastRunLessThanXMinsAgo) & " OR Taskschedule.DateLastRun is null)"
                sSQL &= " AND (TaskSchedule.DateLastRunCompleted < " & _typConnection.dbcConnector.Date2SQL(dteTaskScheduleDateLastRunLessThanXMinsAgo) & " OR Taskschedule.DateLastRunCompleted is null)"
                'run task if time from is <= current time
                sSQL &= " AND (CONVERT(time,TaskScheduleDayTime.TimeFrom, 108)) <= (CONVERT(time,Getdate(), 108))"
                ' Only slots not yet run today qualify: with TimeFrom 09:00, a DateLastRun of
                ' yesterday 09:01 passes, but today 09:01 does not.
                sSQL &= " AND (DateLastRun < (CONVERT(varchar, GETDATE(),102) + ' ' + CONVERT(varchar,TaskScheduleDayTime.TimeFrom, 108)) OR DateLastRun is null)"
                ' SchedDay 0 means a weekly slot matched on DayOfWeek, taken from the .NET
                ' DayOfWeek value (Sunday = 0). Any other SchedDay must equal today's day of
                ' month. SchedDay 31 also fires on the last day of a shorter month, e.g. 30 April.
                sSQL &= " AND ((TaskScheduleDayTime.DayOfWeek=" & iDayOfWeek & " AND TaskScheduleDayTime.SchedDay = 0) OR TaskScheduleDayTime.SchedDay=DATEPART(dd,GETDATE())"
                sSQL &= " OR (TaskScheduleDayTime.SchedDay = 31 AND @LastDayInMonth = 1) )" & vbNewLine
                sSQL &= " AND TaskSchedule.Enabled=1"
            Else
                ' ReferenceID is the report or form ID, not the TaskSchedule ID, and TOP 1 means
                ' only one day/time row is processed even if the schedule has several.
                sSQL &= " AND ReferenceID = " & lOneTaskNowID
            End If

            dsTaskSchedule = _typConnection.dbcConnector.GetDataSet(sSQL)

            Dim enuDatasetIsEmpty As TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(dsTaskSchedule)
            ' DatasetIsEmpty is three-valued: ErrorFound logs and stops, True (no rows) stops
            ' quietly, and only False carries on to the loop.
            If enuDatasetIsEmpty <> TrueFalseErrorType.ErrorFound Then

                If enuDatasetIsEmpty <> TrueFalseErrorType.False Then
                    Exit Try

                End If

            Else
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                Exit Try

            End If

            For Each row As DataRow In dsTaskSchedule.Tables(0).Rows

                ' Must come before any LogTask call, since LogTask takes the schedule ID from this
                ' header.
                _typTaskHeader = CreateNewTaskHeader(row)

                bEmailNeeded = False

                ' GetDateTaskLastRun gives the completion time, or the start time if there is
                ' none. If that is within the last 10 minutes on a scheduled pass, the empty Then
                ' branch skips the row without logging. Because And does not short-circuit, the
                ' lookup also runs for manual runs.
                If Date.Compare(GetDateTaskLastRun(_typTaskHeader.TaskScheduleID), dteTaskScheduleDateLastRunLessThanXMinsAgo) > 0 And lOneTaskNowID = 0 Then
                Else
                    If IsDate(row("ShedDateTime")) = True And lOneTaskNowID = 0 Then
                        ' A slot due more than 180 minutes ago counts as missed. At 12:30 the
                        ' cut-off is 09:30, so a 09:00 slot is skipped and a 10:00 slot runs.
                        If Date.Compare(row("ShedDateTime"), dteEndDateForCheckingIfRunning) < 0 Then
                            'task should have run at row("ShedDateTime") but was skipped because a task was either already running or had just completed recently
                            Me.LogTask("skip")
                            GoTo skipAlreadyRunning
                        End If
                    End If

                    ' One email-log helper per row, disposed when the row finishes, including on
                    ' Continue For.
                    Using objEmailLog As New clsEmailLog.DataWizard(_typConnection)

                        Select Case row("TaskType")
                            Case eTaskType.DataWizardReport
                                ' The start stamp sets DateLastRun and clears the completion
                                ' stamp, which keeps the eligibility query from fetching this task
                                ' again for 10 minutes.
                                Me.LogTask("start")
                                typMELNEREXReport = New cls_MELNEREX_Report(_typConnection)

                                typMELNEREXReport = clsMELNEREX_Report.GetMELNEREXReport(row("MELNEREXObjectID"), _typConnection)
                                ' An ID of 0 means the report was not found. The end stamp is
                                ' still written before moving on, so the schedule is not left
                                ' marked as started.
                                If typMELNEREXReport.ID = 0 Then
                                    'raise error
                                    Dim sMsg As String = "Could not find Data Wizard Report with ID=" & row("MELNEREXObjectID") & ". No email was sent"
                                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, vbCritical)
                                    Me.LogTask("end")
                                    Continue For
                                End If

                                ' The flag is compared trimmed and upper-cased. When it is set,
                                ' the report's SQL is run first, and the task ends with no email
                                ' or export unless DatasetIsEmpty returns False, i.e. for an empty
                                ' result and for an error alike.
                                If typMELNEREXReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_SUPRESS_IF_NO_DATA").Trim.ToUpper() = "TRUE" Then
                                    dsDataSource = _typConnection.dbcConnector.GetDataSet(typMELNEREXReport.GetSQLStatement(0, 0, False, ""))
                                    If _typConnection.dbcConnector.DatasetIsEmpty(dsDataSource) = TrueFalseErrorType.False Then
                                        'rows found
                                    Else
                                        Me.LogTask("end")
                                        Continue For
                                    End If
                                End If

                                'check to see If we send an email
                                For Each typSchedConfig As cls_TaskScheduleConfig In typMELNEREXReport._TaskSchedule.TaskScheduleConfig
                                    ' Email is sent only when the
                                    ' DATAWIZARDREPORT_EMAIL_RECIPIENTS key exists with a
                                    ' non-empty value; the first matching key decides either way.
                                    If typSchedConfig._ConfigKey = "DATAWIZARDREPORT_EMAIL_RECIPIENTS" Then
                                        If typSchedConfig.ConfigValue = "" Then
                                            Exit For
                                        Else
                                            bEmailNeeded = True
                                            Exit For
                                        End If
                                    End If
                                Next typSchedConfig

                                'send the email
                                If bEmailNeeded Then
                                    sEmailBody = "DataWizard Report" & vbNewLine & vbNewLine & "Name: " & typMELNEREXReport.Name
                                    ' On failure the connector's last error is reported before a
                                    ' failed outcome row is written.
                                    If objEmailLog.EmailDataWizardDocument(typMELNEREXReport, EnumEmailLogRunType.DataWizardReport) = False Then
                                        'file didn't deploy successfully, email ops
                                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                                        Me.WriteProcessLog(False, "Email failed to create", sEmailBody)
                                    Else
                                        Me.WriteProcessLog(True, "Email created", sEmailBody)
                                    End If
                                End If

                                'create the Export Document 
                                If typMELNEREXReport.ExportFilePath <> "" Then
                                    ' An empty return marks a failed build or write; otherwise the
                                    ' returned name is used in the log text.
                                    sDeployOutputFileName = DeployOutputFileReport(typMELNEREXReport)
                                    If sDeployOutputFileName <> "" Then

                                        sEmailBody = "DataWizard Report" & vbNewLine & vbNewLine & "Name: " & typMELNEREXReport.Name
                                        sEmailBody &= vbNewLine & vbNewLine & "File created: " & typMELNEREXReport.ExportFilePath & sDeployOutputFileName
                                        Me.WriteProcessLog(True, "File created: " & sDeployOutputFileName, sEmailBody)

                                    Else
                                        sEmailBody = "DataWizard Report" & vbNewLine & vbNewLine & "Name: " & typMELNEREXReport.Name
                                        sEmailBody &= vbNewLine & vbNewLine & "File failed to create in folder: " & typMELNEREXReport.ExportFilePath
                                        Me.WriteProcessLog(False, "File failed to create", sEmailBody)

                                    End If
                                End If

                                Me.LogTask("end")

                            ' Forms have no suppress-if-empty check and no export step; an email
                            ' is always attempted once the form is found.
                            Case eTaskType.DataWizardForm

                                Me.LogTask("start")

                                Dim objMELNEREXForm As New clsMELNEREX_Form(_typConnection)
                                typMELNEREXForm = New cls_MELNEREX_Form
                                typMELNEREXForm = objMELNEREXForm.GetMELNEREX_Form(row("MELNEREXObjectID"))
                                ' A form that is not found comes back with ID 0 and is handled
                                ' like a missing report.
                                If typMELNEREXForm.ID = 0 Then
                                    'raise error
                                    Dim sMsg As String = "Could not find Data Wizard Form with ID=" & row("MELNEREXObjectID") & ". No email was sent"
                                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sMsg, vbCritical)
                                    Me.LogTask("end")
                                    Continue For
                                End If

                                'send the email
                                If objEmailLog.EmailDataWizardDocument(typMELNEREXForm, EnumEmailLogRunType.DataWizardForm) = False Then
                                    'file didn't deploy successfully, email ops
                                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, vbCritical)
                                    Me.WriteProcessLog(False, "Email failed to create", "DataWizard Form" & vbNewLine & vbNewLine & "Name: " & typMELNEREXForm.Name)
                                Else
                                    Me.WriteProcessLog(True, "Email created", "DataWizard Form" & vbNewLine & vbNewLine & "Name: " & typMELNEREXForm.Name)
                                End If

                                Me.LogTask("end")

                        End Select
                    End Using

                End If
' Target of the missed-slot GoTo; the loop simply moves on to the next row.
skipAlreadyRunning:
            Next

        Catch ex As Exception
            ' Any exception leaves the loop, so rows after the failing one are not processed on
            ' this pass.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Copies the schedule and object IDs from the query row into a fresh header. On exception it
    ''' reports the error and returns Nothing, which would make the later LogTask call fail.
    ''' </summary>
    Private Function CreateNewTaskHeader(row As DataRow) As cls_TaskHeader

        Try
            Dim typNewTaskHeader As New cls_TaskHeader
            With typNewTaskHeader
                Select Case row("TaskType")
                    Case eTaskType.DataWizardReport
                    Case eTaskType.DataWizardForm
                End Select
                .TaskScheduleID = row("TaskScheduleID")
                ' TaskTypeID receives the report or form ID from the query, not the task type.
                .TaskTypeID = row("MELNEREXObjectID")
                .ProcessStart = Now
            End With
            Return typNewTaskHeader
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Reads one schedule row by ID and never raises: missing data or an exception returns the
    ''' default.
    ''' </summary>
    Private Function GetDateTaskLastRun(lTaskScheduleID As Long) As Date
        'get the date the task was last run
        'the value is required to make sure a schedule is not doubled up in running

        Dim sSQL As String = ""
        Dim ds As New DataSet
        ' Defaults to a year ago, so a missing or null stamp compares as old and never blocks a
        ' run.
        Dim dte As DateTime = Date.Now.AddYears(-1)

        Try

            ' Prefers the completion stamp and falls back to the start stamp when the task has not
            ' finished.
            sSQL = "SELECT isnull(DateLastRunCompleted, DateLastRun) As DateLastRun " & " From TaskSchedule " & "Where ID = " & lTaskScheduleID

            ds = _typConnection.dbcConnector.GetDataSet(sSQL)


            If _typConnection.dbcConnector.DatasetIsEmpty(ds) = TrueFalseErrorType.False Then
                If IsDate(ds.Tables(0).Rows(0)("DateLastRun")) Then
                    dte = ds.Tables(0).Rows(0)("DateLastRun")
                End If
            End If

        Catch ex As Exception
        End Try

        Return dte

    End Function

    ''' <summary>
    ''' Returns the file name. An exception or a document that fails to build returns "" instead. The output type is read from config
    ''' by its description.
    ''' </summary>
    Private Function DeployOutputFileReport(typReport As cls_MELNEREX_Report) As String
        Dim bHasDownloaded As Boolean = False
        Dim sFileName As String = ""

        Try
            Dim memsOutputFile As New MemoryStream
            Dim sAttachSizes As String = ""
            Dim sFileFullPath As String = ""
            Dim enuOutputFileFormat As eEmailAttachFileType = eEmailAttachFileType.PDF
            Dim exportDocumentDescription As String
            Dim exportFileFolder As String = ""
            Dim exportFilePathWithFilename As String = ""

            exportFileFolder = typReport.ExportFilePath
            ' The name comes from the report with its replacements already applied; this is what
            ' the caller logs on success.
            sFileName = typReport.ExportFileNameWithReplacements


            ' With no folder nothing is written, yet the name is still returned after Exit Try;
            ' the caller only calls this when ExportFilePath is non-empty.
            If exportFileFolder = "" Then

                Exit Try


            Else
                exportDocumentDescription = typReport._TaskSchedule.GetConfigValue("DATAWIZARDREPORT_OUTPUT_TYPE").Trim
                ' The configured output-type text is matched by description against the
                ' EMAIL_ATTACH_FILE_TYPE parameters, and the resulting ID is used as the file
                ' format.
                enuOutputFileFormat = _typConnection.prmParameters.GetParamID("EMAIL_ATTACH_FILE_TYPE", SearchParam_Types.Failsafe, exportDocumentDescription, SearchParam_SortByTypes.Description)

                'build the report
                Using clsMELNEREXReport As New clsMELNEREX_Common(_typConnection)
                    ' Fills memsOutputFile with the document; its Boolean result decides whether
                    ' anything is written to disk.
                    bHasDownloaded = clsMELNEREXReport.BuildExportDocument(typReport, enuOutputFileFormat, memsOutputFile, sFileName, sAttachSizes, "", "")
                End Using


                'write the file out to the ops folder
                exportFilePathWithFilename = System.IO.Path.Combine(exportFileFolder, sFileName)

                If bHasDownloaded = True Then
                    ' File.Create overwrites any existing file of the same name, so a rerun with
                    ' the same name replaces the earlier export.
                    Using outPutFile As System.IO.Stream = File.Create(exportFilePathWithFilename)
                        ' WriteTo copies the whole buffer regardless of the stream's Position.
                        memsOutputFile.WriteTo(outPutFile)
                        memsOutputFile.Close()
                    End Using
                Else
                    Return ""
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return ""
        End Try


        Return sFileName

    End Function

    Private Sub UpdateDateLastRun(lTaskScheduleID As Long)
        'update the task schedule with date/time for last run
        Dim sSQL As String

        Try
            sSQL = "UPDATE TaskSchedule SET DateLastRun=" & _typConnection.dbcConnector.Date2SQL(Now) & " WHERE ID=" & lTaskScheduleID
            _typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' The argument is lower-cased and trimmed, so "Start" and " start " both work. Any value other
    ''' than start, end or skip leaves the SET list empty, and the failing statement is reported
    ''' through the handler.
    ''' </summary>
    Public Sub LogTask(ByVal sStartEnd As String)
        Try
            Dim lTaskScheduleID As Long
            Dim dte As Date
            Dim sSql As String

            sStartEnd = sStartEnd.ToLower.Trim

            lTaskScheduleID = _typTaskHeader.TaskScheduleID
            ' Without a positive schedule ID on the current header nothing is updated.
            If lTaskScheduleID <= 0 Then
                Exit Sub
            End If
            dte = System.DateTime.Now

            sSql = ""

            'Build SQL
            sSql = "UPDATE TaskSchedule SET "

            ' Clearing the completion and skip stamps marks the task as running; the eligibility
            ' query and GetDateTaskLastRun both read these columns.
            If sStartEnd = "start" Then
                sSql &= " DateLastRun = " & _typConnection.dbcConnector.Date2SQL(dte)
                sSql &= ", DateLastRunCompleted = NULL " 'set as null for this task
                sSql &= ", DateLastRunSkipped = NULL " 'set as null for this task
                sSql &= ", RunNow = 0 " 'set as 0/False as script can only run on enabled tasks

            ElseIf sStartEnd = "end" Then
                sSql &= " DateLastRunCompleted = " & _typConnection.dbcConnector.Date2SQL(dte)
                sSql &= ", DateLastRunSkipped = NULL " 'set as null for this task
                sSql &= ", RunNowRequested = NULL " 'set as null for this task 
                sSql &= ", RunNow = 0 " 'set as 0/False as script can only run on enabled tasks

            ElseIf sStartEnd = "skip" Then
                ' Only the skip stamp changes and DateLastRun is untouched. The missed slot
                ' therefore still matches the query and is skipped, and re-stamped, on each later
                ' pass that day.
                sSql &= " DateLastRunSkipped = " & _typConnection.dbcConnector.Date2SQL(dte)

            End If

            sSql &= " WHERE ID = " & lTaskScheduleID

            _typConnection.dbcConnector.ExecSQL(sSql)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

    End Sub

    ''' <summary>
    ''' Writes the outcome onto the shared header and inserts it as a new row, returning whether the
    ''' insert succeeded. The second argument is stored as FileName, and callers pass status text
    ''' such as "Email created". Calling twice for one task inserts two rows with the same
    ''' ProcessStart.
    ''' </summary>
    Private Function WriteProcessLog(bSuccess As Boolean, sFilename As String, sReport As String) As Boolean
        Dim bResult As Boolean = False

        Try
            With _typTaskHeader
                If bSuccess Then
                    ' Processed and Exceptions are mutually exclusive 1/0 flags for success or
                    ' failure.
                    .Processed = 1
                    .Exceptions = 0
                Else
                    .Processed = 0
                    .Exceptions = 1

                End If

                .ProcessEnd = Now
                .FileName = sFilename
                .Report = sReport

            End With
            bResult = clsTaskHeader.InsertTaskHeader(_typTaskHeader, _typConnection)
            If Not bResult Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Insert Task Header failed", vbCritical)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try
        Return bResult

    End Function

    ''' <summary>
    ''' Only stores the connection. Tasks are run by ProcessMELNEREXSchedule.
    ''' </summary>
    Public Sub New(ByVal typConnection As IConnectionVars)

        Try
            _typConnection = typConnection
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' No resources are held, so nothing is released here; repeated calls only set the flag
        ' again.
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
