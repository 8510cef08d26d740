''' <summary>
''' Builds human-readable text that describes a task's schedule. Describe chooses its wording from
''' the schedule type. It puts together an optional heading line, a sentence for the schedule
''' itself, and a closing date-window line that DescribeDateWindow supplies. Both methods pass any
''' exception to the connection's error handler and then return the text built so far, so callers
''' get a partial or empty string instead of an exception. For day-of-month entries, a
''' clsTaskScheduleDayTime instance decides whether a short-month note is appended.
''' </summary>
Public Class clsTaskFrequency
    ''' <summary>
    ''' Setting bShortAsPossible drops the heading line. strFO is declared outside the Try, so any
    ''' text built before an error is still returned.
    ''' </summary>
    Shared Function Describe(ByVal typTaskFrequency As LANTAVIA.Entities.cls_TaskFrequency, ByVal bShortAsPossible As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strFO As String = ""
        Try
            Dim strDOW As String = ""
            Select Case typTaskFrequency.ScheduleType
                Case LANTAVIA.Enums.eTaskScheduleType.None
                    strFO = ""
                Case LANTAVIA.Enums.eTaskScheduleType.SecondsInterval
                    If Not bShortAsPossible Then strFO = "Interval of seconds"
                    ' The newline is added only after a heading, so the short form starts straight
                    ' at the sentence.
                    If Not strFO = "" Then strFO += vbNewLine
                    strFO += "Executes task every " & typTaskFrequency.Seconds
                    If typTaskFrequency.ExcludeWeekends = LANTAVIA.Enums.YesNoType.Yes Then
                        strFO += " seconds, except on Weekends."
                    Else
                        strFO += " seconds."
                    End If
                    ' A time range is printed only when both the start time and the end time have
                    ' a nonzero hour or minute. A window of 00:00 to 06:00 therefore prints no
                    ' range at all.
                    If (typTaskFrequency.ScheduleStartTime.Hour > 0 Or typTaskFrequency.ScheduleStartTime.Minute > 0) And
                       (typTaskFrequency.ScheduleEndTime.Hour > 0 Or typTaskFrequency.ScheduleEndTime.Minute > 0) Then
                        strFO += " From " & Format(typTaskFrequency.ScheduleStartTime, "HH:mm") & " until " & Format(typTaskFrequency.ScheduleEndTime, "HH:mm") & "."
                    End If

                    ' DescribeDateWindow returns an empty string when neither date is set, so the
                    ' text then ends with a bare newline.
                    strFO += vbNewLine + DescribeDateWindow(typTaskFrequency, typConnection)

                Case LANTAVIA.Enums.eTaskScheduleType.IntervalTimes
                    ' IntervalTimes produces fixed text with no heading and no date window.
                    strDOW = "Run Manually"
                    strFO = strDOW
                Case LANTAVIA.Enums.eTaskScheduleType.DayOfWeek
                    ' Entries are sorted by DayOfWeek before joining, so the list follows day
                    ' order rather than stored order.
                    For Each DOW As LANTAVIA.Entities.cls_TaskScheduleDayTime In From c In typTaskFrequency.TaskScheduleDayTime Order By c.DayOfWeek
                        If strDOW <> "" Then strDOW += ", "
                        strDOW += DOW._DOW_Description.ToString + " at " + DOW.TimeFrom
                    Next DOW

                    If Not bShortAsPossible Then strFO = "Day of the week frequency"
                    If Not strFO = "" Then strFO += vbNewLine
                    If strDOW = "" Then
                        strFO += " (no days defined) "
                    Else
                        strFO += "Executes task every " & strDOW
                    End If
                    strFO += vbNewLine + DescribeDateWindow(typTaskFrequency, typConnection)

                Case LANTAVIA.Enums.eTaskScheduleType.DayOfMonth
                    For Each DOM As LANTAVIA.Entities.cls_TaskScheduleDayTime In From c In typTaskFrequency.TaskScheduleDayTime Order By c.SchedDay
                        ' Only days 1 to 31 that have a time are listed. Other entries are skipped
                        ' silently, and if every entry is skipped the "(no days defined)" text is
                        ' used.
                        If DOM.SchedDay > 0 And DOM.SchedDay < 32 And DOM.TimeFrom <> "" Then
                            If strDOW <> "" Then strDOW += ", "
                            strDOW += clsCommonFunctions.DayWithSuffix(DOM.SchedDay, typConnection) + " day at " + DOM.TimeFrom
                            Dim oTFDT As New clsTaskScheduleDayTime

                            Dim DVA As LANTAVIA.Enums.eShortMonthDayAction = LANTAVIA.Enums.eShortMonthDayAction.NA
                            ' A result of NA means no short-month action note is added. Any other
                            ' value appends the entry's action description in brackets.
                            DVA = oTFDT.GetValidDayAction(DOM, typConnection)
                            If LANTAVIA.Enums.eShortMonthDayAction.NA <> DVA Then
                                strDOW += " (" + DOM._DayActionDesc + ")"
                            End If
                            Dim WA As LANTAVIA.Enums.eTaskWeekendType = LANTAVIA.Enums.eTaskWeekendType.NA
                            ' The weekend note follows the same rule: it is appended only when the
                            ' valid weekend action is not NA.
                            WA = DOM.ValidWeekendAction
                            If LANTAVIA.Enums.eTaskWeekendType.NA <> WA Then
                                strDOW += " (" + DOM._WeekendActionDesc + ")"
                            End If
                        End If
                    Next DOM

                    If Not bShortAsPossible Then strFO = "Day of month frequency"
                    If Not strFO = "" Then strFO += vbNewLine
                    If strDOW = "" Then
                        strFO += " (no days defined) "
                    Else
                        strFO += "Executes task on the " & strDOW + " of each month."
                    End If
                    strFO += vbNewLine + DescribeDateWindow(typTaskFrequency, typConnection)

                Case LANTAVIA.Enums.eTaskScheduleType.DayOfMonthNamed
                    If Not bShortAsPossible Then strFO = "Named Day of month frequency"
                    If Not strFO = "" Then strFO += vbNewLine
                    ' The day number in this sentence comes from the Seconds field.
                    strFO += "Executes task every " & typTaskFrequency.Seconds & " day of the month."
                    strFO += vbNewLine + DescribeDateWindow(typTaskFrequency, typConnection)

                ' These types match but add nothing, so the result stays empty. Any schedule type
                ' not listed throws, and the error goes to the handler.
                Case LANTAVIA.Enums.eTaskScheduleType.MinutesInterval,
                     LANTAVIA.Enums.eTaskScheduleType.HoursInterval,
                     LANTAVIA.Enums.eTaskScheduleType.Daily,
                     LANTAVIA.Enums.eTaskScheduleType.Weekly,
                     LANTAVIA.Enums.eTaskScheduleType.Monthly,
                     LANTAVIA.Enums.eTaskScheduleType.Yearly,
                     LANTAVIA.Enums.eTaskScheduleType.WeekOfMonth,
                     LANTAVIA.Enums.eTaskScheduleType.Once

                Case Else
                    Throw New Exception("Schedule Type not described (missing)")
            End Select

        Catch ex As Exception
            ' The handler receives the current method's name with the exception. Execution then
            ' continues to the return, which gives back the partial text.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFO
    End Function

    Shared Function DescribeDateWindow(ByVal typTaskFrequency As LANTAVIA.Entities.cls_TaskFrequency, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strFO As String = ""
        Try
            ' A year of 1900 or earlier counts as unset, so a default DateTime (year 1) gives no
            ' date. The branches cover both dates, end only, and start only; with neither date the
            ' result is empty.
            If typTaskFrequency.ScheduleStart.Year > 1900 And
                typTaskFrequency.ScheduleEnd.Year > 1900 Then
                strFO = "Runs between " + typConnection.mlpProcessor.FormatDate(typTaskFrequency.ScheduleStart, "DATE_AndTime")
                strFO += " and " + typConnection.mlpProcessor.FormatDate(typTaskFrequency.ScheduleEnd, "DATE_AndTime")
            ElseIf typTaskFrequency.ScheduleEnd.Year > 1900 Then
                strFO = "Runs until " + typConnection.mlpProcessor.FormatDate(typTaskFrequency.ScheduleEnd, "DATE_AndTime")
            ElseIf typTaskFrequency.ScheduleStart.Year > 1900 Then
                strFO = "Runs from " + typConnection.mlpProcessor.FormatDate(typTaskFrequency.ScheduleStart, "DATE_AndTime") + " onwards"
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFO
    End Function
End Class
