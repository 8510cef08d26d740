Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' Production shifts ([Shift]). StartTime and EndTime hold the time of day; the days a shift runs
''' are the flags [Monday] .. [Sunday] (1 = runs). A shift that runs over midnight ends on the day
''' after it starts.
''' </summary>
Public Class clsShift

    Private Shared ReadOnly _sDayColumns() As String = {"Sunday", "Monday", "Tuesday", "Wednesday", "Thursday", "Friday", "Saturday"}

#Region "Get Routines"

    Public Shared Function GetSQL_Shift(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT [ID], [Code], [Name], [StartTime], [EndTime] "
            sSQL &= ", ISNULL([RunsOverMidnight],0) AS [RunsOverMidnight] "
            sSQL &= ", ISNULL([OverallHours],0) AS [OverallHours] "
            sSQL &= ", ISNULL([DailyOverheadPerc],0) AS [DailyOverheadPerc] "
            sSQL &= ", ISNULL([AutoScheduleMinutes],0) AS [AutoScheduleMinutes] "
            sSQL &= " FROM [Shift] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' All shifts of sCondition, keyed by ID (ascending).
    ''' </summary>
    Public Shared Function GetAllShifts(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal htParameters As Hashtable = Nothing) As SortedDictionary(Of Long, cls_Shift)
        Dim dtsDataset As DataSet
        GetAllShifts = New SortedDictionary(Of Long, cls_Shift)
        Try
            dtsDataset = typConnection.dbcConnector.GetDataSet(GetSQL_Shift(sCondition, typConnection), "Table", htParameters)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typShift As cls_Shift = Populate_Shift(dtrRow)
                        GetAllShifts.Add(typShift.ID, typShift)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The shift with that ID, or an empty one when none matches.
    ''' </summary>
    Public Shared Function GetShift(ByVal lShiftID As Long, ByVal typConnection As IConnectionVars) As cls_Shift
        Dim sdShifts As SortedDictionary(Of Long, cls_Shift) = GetAllShifts(typConnection, " WHERE [ID] = @ID", New Hashtable From {{"@ID", lShiftID}})
        If sdShifts.ContainsKey(lShiftID) Then Return sdShifts(lShiftID)
        Return New cls_Shift
    End Function

    Private Shared Function Populate_Shift(ByVal dtrRow As DataRow) As cls_Shift
        Dim typShift As New cls_Shift
        With dtrRow
            typShift.ID = CLng(.Item("ID"))
            typShift.Code = .Item("Code").ToString
            typShift.Name = .Item("Name").ToString
            If Not IsDBNull(.Item("StartTime")) Then typShift.StartTime = CDate(.Item("StartTime"))
            If Not IsDBNull(.Item("EndTime")) Then typShift.EndTime = CDate(.Item("EndTime"))
            typShift.RunsOverMidnight = CInt(.Item("RunsOverMidnight")) <> 0 OrElse typShift.EndTime.TimeOfDay <= typShift.StartTime.TimeOfDay
            typShift.OverallHours = CDec(.Item("OverallHours"))
            typShift.DailyOverheadPerc = CDec(.Item("DailyOverheadPerc"))
            typShift.AutoScheduleMinutes = CInt(.Item("AutoScheduleMinutes"))
            typShift.Duration = ShiftLength(typShift)
        End With
        Return typShift
    End Function

#End Region

#Region "Shift Times"

    Private Shared Function ShiftLength(ByVal typShift As cls_Shift) As TimeSpan
        ShiftLength = typShift.EndTime.TimeOfDay - typShift.StartTime.TimeOfDay
        If typShift.RunsOverMidnight Then ShiftLength = ShiftLength.Add(TimeSpan.FromDays(1))
    End Function

    ''' <summary>
    ''' The hours a shift works: OverallHours where set, else the time from start to end.
    ''' </summary>
    Public Shared Function GetShiftWorkHours(ByVal typShift As cls_Shift, ByVal typConnection As IConnectionVars) As Decimal
        Try
            If typShift.OverallHours > 0 Then Return typShift.OverallHours
            Return CDec(ShiftLength(typShift).TotalHours)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Sets StartTime to the shift's start on dtShiftDate's day and EndTime to its end (the next day
    ''' for a shift over midnight).
    ''' </summary>
    Public Shared Sub SetShiftActualStartFinishTimes(ByRef typShift As cls_Shift, ByVal dtShiftDate As Date, ByVal typConnection As IConnectionVars)
        Try
            Dim tsLength As TimeSpan = ShiftLength(typShift)
            typShift.StartTime = dtShiftDate.Date.Add(typShift.StartTime.TimeOfDay)
            typShift.EndTime = typShift.StartTime.Add(tsLength)
            typShift.Duration = tsLength
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The start of the run of the shift that dtDateTime falls in: the same day's start, or, when
    ''' bAllowPreviousDay and the time lies before the end of a shift over midnight that began the day
    ''' before, the previous day's start. With bSetShiftTimes the shift's times are set to that run.
    ''' </summary>
    Public Shared Function GetShiftActualStartDateTime(ByRef typShift As cls_Shift, ByVal dtDateTime As Date, ByVal typConnection As IConnectionVars, Optional ByVal bAllowPreviousDay As Boolean = True, Optional ByVal bSetShiftTimes As Boolean = False) As Date
        Dim dtStart As Date = dtDateTime.Date.Add(typShift.StartTime.TimeOfDay)
        Try
            If bAllowPreviousDay AndAlso typShift.RunsOverMidnight AndAlso dtDateTime < dtStart AndAlso dtDateTime < dtStart.AddDays(-1).Add(ShiftLength(typShift)) Then
                dtStart = dtStart.AddDays(-1)
            End If
            If bSetShiftTimes Then SetShiftActualStartFinishTimes(typShift, dtStart, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtStart
    End Function

    ''' <summary>
    ''' True when a run of the shift that starts on a day it runs covers dtDateTime (start included,
    ''' end not).
    ''' </summary>
    Public Shared Function DoesShiftRunAtThisTime(ByVal typShift As cls_Shift, ByVal dtDateTime As Date, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Dim dtStart As Date = GetShiftActualStartDateTime(typShift, dtDateTime, typConnection, True, False)
            If dtDateTime < dtStart OrElse dtDateTime >= dtStart.Add(ShiftLength(typShift)) Then Return False
            Return DoesShiftRunOnDayOfWeek(typShift, dtStart, typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True when the shift starts a run on dtDate's day of the week ([Shift].[Monday] .. [Sunday]).
    ''' bIsInTransaction reads inside the connector's open transaction.
    ''' </summary>
    Public Shared Function DoesShiftRunOnDayOfWeek(ByVal typShift As cls_Shift, ByVal dtDate As Date, ByVal typConnection As IConnectionVars, Optional ByVal bIsInTransaction As Boolean = False) As Boolean
        Try
            Dim sSQL As String = " SELECT ISNULL([" & _sDayColumns(CInt(dtDate.DayOfWeek)) & "],0) AS [Runs] FROM [Shift] WHERE [ID] = @ID"
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ID", typShift.ID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return CInt(dtsDataset.Tables(0).Rows(0)("Runs")) <> 0
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

End Class
