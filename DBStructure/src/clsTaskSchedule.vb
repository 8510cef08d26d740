' Loads a task's schedule from [TaskSchedule] by task type and reference. It then fills the
' schedule's reporting groups through clsTaskScheduleGroups and its key/value settings from
' [TaskScheduleConfig]. A separate routine reads the schedule's run-time lines through
' clsTaskScheduleDayTime and turns them into one readable string; it needs a saved schedule ID to
' do so. Errors go to chlHandler.Err_Handler and leave a new or partly filled schedule instead of
' throwing.
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The schedule of a task ([TaskSchedule]: one per TaskType and ReferenceID, e.g. a data wizard
''' report), with its reporting groups ([TaskScheduleGroups]), its settings ([TaskScheduleConfig]:
''' ConfigKey, ConfigValue) and its run times ([TaskScheduleDayTime]).
''' </summary>
Public Class clsTaskSchedule

    ''' <summary>
    ''' The schedule of the task's record; a new, unsaved one of that type when it has none.
    ''' With bLoadDetail its reporting groups and settings are loaded too.
    ''' </summary>
    Public Shared Function GetTaskSchedule(ByVal eType As eTaskType, ByVal lReferenceID As Long, ByVal typConnection As IConnectionVars, Optional ByVal bLoadDetail As Boolean = True) As cls_TaskSchedule
        Dim typTaskSchedule As New cls_TaskSchedule(eType)
        Try
            ' Rows are ordered by ID, so when several schedules share a type and reference, the
            ' one with the lowest ID is used.
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ID] FROM [TaskSchedule] WHERE [TaskType] = @TaskType AND [ReferenceID] = @ReferenceID ORDER BY [ID] ", "Table", New Hashtable From {{"@TaskType", CInt(eType)}, {"@ReferenceID", lReferenceID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                ' On a read error or when no row is found, the unsaved schedule built above is
                ' returned, with no ID and the given type.
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return typTaskSchedule
                Case TrueFalseErrorType._True
                    Return typTaskSchedule
            End Select
            ' Reached only when the result has at least one row.
            typTaskSchedule.ID = CLng(dtsData.Tables(0).Rows(0)("ID"))
            ' Without bLoadDetail, the schedule holds only its ID and type.
            If Not bLoadDetail Then Return typTaskSchedule

            Dim dtsGroups As DataSet = typConnection.dbcConnector.GetDataSet(clsTaskScheduleGroups.GetSQL_TaskScheduleGroups(typConnection, " WHERE [TaskScheduleGroups].[TaskScheduleID] = @TaskScheduleID"), "Table", New Hashtable From {{"@TaskScheduleID", typTaskSchedule.ID}})
            ' ReportingGroups is replaced only when group rows were found; otherwise it keeps the
            ' value the constructor gave it.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsGroups) = TrueFalseErrorType._False Then
                Dim lstGroups As New List(Of cls_TaskScheduleGroups)
                For iRow As Integer = 0 To dtsGroups.Tables(0).Rows.Count - 1
                    ' Populate_TaskScheduleGroups gets the whole data set and a row index, and
                    ' turns that row into one group.
                    lstGroups.Add(clsTaskScheduleGroups.Populate_TaskScheduleGroups(dtsGroups, typConnection, iRow))
                Next
                typTaskSchedule.ReportingGroups = lstGroups.ToArray
            End If

            Dim dtsConfig As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [ConfigKey], [ConfigValue] FROM [TaskScheduleConfig] WHERE [TaskScheduleID] = @TaskScheduleID", "Table", New Hashtable From {{"@TaskScheduleID", typTaskSchedule.ID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsConfig)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType._False
                    For Each drwConfig As DataRow In dtsConfig.Tables(0).Rows
                        ' ToString turns a NULL ConfigValue into an empty string. Settings are
                        ' appended to the constructor's list in the order the database returns
                        ' them, since this query has no ORDER BY.
                        typTaskSchedule.TaskScheduleConfig.Add(New cls_TaskScheduleConfig With {._ConfigKey = drwConfig("ConfigKey").ToString, .ConfigValue = drwConfig("ConfigValue").ToString})
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTaskSchedule
    End Function

    ''' <summary>
    ''' A one-line description of when the task runs, e.g. "Monday 08:00, Day 31 17:30"; "" for
    ''' a schedule without run times.
    ''' </summary>
    Public Shared Function DescribePrecis(ByVal typTaskSchedule As cls_TaskSchedule, ByVal typConnection As IConnectionVars) As String
        Dim lstParts As New List(Of String)
        Try
            ' A missing or unsaved schedule has no stored run times, so its description is "".
            If typTaskSchedule Is Nothing OrElse typTaskSchedule.ID <= 0 Then Return ""
            For Each typDayTime As cls_TaskScheduleDayTime In clsTaskScheduleDayTime.GetTaskScheduleDayTime_Lines(typTaskSchedule.ID, typConnection)
                Dim sDay As String
                ' SchedDay 0 marks a weekday line; any other value is a day number, so SchedDay 31
                ' gives "Day 31".
                If typDayTime.SchedDay = 0 Then
                    ' The stored weekday description comes first. Without one, DayOfWeek counts
                    ' from 0 for Sunday, so DayOfWeek 1 becomes WeekdayName(2, ...) = "Monday".
                    sDay = If(typDayTime._DOW_Description <> "", typDayTime._DOW_Description, WeekdayName(typDayTime.DayOfWeek + 1, False, FirstDayOfWeek.Sunday))
                Else
                    sDay = "Day " & typDayTime.SchedDay
                End If
                Dim sTime As String = typDayTime.TimeFrom
                ' A TimeFrom that parses as a date or time is cut to 24-hour HH:mm, so "5:30 PM"
                ' gives "17:30"; any other text is kept as stored.
                If IsDate(sTime) Then sTime = CDate(sTime).ToString("HH:mm")
                ' Trim drops the trailing space when TimeFrom is empty, leaving for example
                ' "Monday".
                lstParts.Add((sDay & " " & sTime).Trim)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Parts keep the order that GetTaskScheduleDayTime_Lines returns. After an exception, the
        ' parts gathered so far are still joined and returned.
        Return String.Join(", ", lstParts)
    End Function

End Class
