' Builds the SELECT text over [FMS_GL_Calendar], runs it with a caller's condition and maps each
' row through Populate_FMS_GL_Calendar. The single-period lookups take the first row of that list,
' and GetBasicDetails and GetGLYearID both go through the lookup by ID. Only the columns
' GetSQL_FMS_GL_Calendar selects are loaded, so no ledger status column is read here. A missing
' period or a failed read gives an empty list or an empty object.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports System.Reflection

''' <summary>
''' GL periods ([FMS_GL_Calendar]: ID, YearID, GLPeriod, PeriodName, PeriodShortName,
''' PeriodStartDate, PeriodEndDate, PeriodStatusID and one status column a ledger, see
''' clsGL_CalendarFunction).
''' </summary>
Public Class clsGL_Calendar

    Public Shared Function GetSQL_FMS_GL_Calendar(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' YearID and PeriodStatusID are wrapped in ISNULL so that Populate's CLng never meets
            ' DBNull.
            sSQL = " SELECT [ID], ISNULL([YearID],0) AS [YearID], [GLPeriod], [PeriodName], [PeriodShortName] "
            sSQL &= ", [PeriodStartDate], [PeriodEndDate], ISNULL([PeriodStatusID],0) AS [PeriodStatusID] "
            sSQL &= " FROM [FMS_GL_Calendar] "
            ' Appended as is, so sCondition must be empty or begin with WHERE, and every @name in
            ' it needs a value in the caller's htParameters.
            sSQL &= sCondition
        Catch ex As Exception
            ' On an exception the returned text runs LogCriticalError with this method's name
            ' instead of the select.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Expects exactly the column names that GetSQL_FMS_GL_Calendar selects; any other query passed
    ''' here must alias its columns the same way.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_Calendar(ByVal dtrRow As DataRow) As cls_FMS_GL_Calendar
        Dim typCalendar As New cls_FMS_GL_Calendar
        With dtrRow
            typCalendar.ID = CLng(.Item("ID"))
            typCalendar.YearID = CLng(.Item("YearID"))
            typCalendar.GLPeriod = .Item("GLPeriod").ToString
            typCalendar.PeriodName = .Item("PeriodName").ToString
            typCalendar.PeriodShortName = .Item("PeriodShortName").ToString
            ' A null start or end date leaves the object's default Date value.
            If Not IsDBNull(.Item("PeriodStartDate")) Then typCalendar.PeriodStartDate = CDate(.Item("PeriodStartDate"))
            If Not IsDBNull(.Item("PeriodEndDate")) Then typCalendar.PeriodEndDate = CDate(.Item("PeriodEndDate"))
            typCalendar.PeriodStatusID = CLng(.Item("PeriodStatusID"))
        End With
        Return typCalendar
    End Function

    ''' <summary>
    ''' The periods that sCondition (" WHERE ...", appended as is) selects, by start date; a
    ''' lYearID above 0 keeps that year's only. htParameters holds the values sCondition names.
    ''' </summary>
    Public Shared Function GetFMS_GL_Calendars(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal lYearID As Long = -1, Optional ByVal htParameters As Hashtable = Nothing) As List(Of cls_FMS_GL_Calendar)
        Dim dtsDataset As DataSet
        ' The function name is the return variable, so the list is returned empty when the query
        ' fails or throws.
        GetFMS_GL_Calendars = New List(Of cls_FMS_GL_Calendar)
        Try
            Dim sSQL As String = GetSQL_FMS_GL_Calendar(sCondition, typConnection)
            ' The select is wrapped as a derived table so that the year filter works whatever
            ' sCondition holds. ORDER BY is appended only after the wrap, since SQL Server rejects
            ' ORDER BY inside a derived table that has no TOP.
            If lYearID > 0 Then sSQL = " SELECT * FROM (" & sSQL & ") AS [Cal] WHERE [YearID] = @YearID"
            ' The caller's hashtable is copied, so adding @YearID never changes it; @YearID is
            ' always added, even at -1. If the caller's table already has @YearID, the Add throws,
            ' and the catch leaves the list empty.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL & " ORDER BY [PeriodStartDate] ", "Table", New Hashtable(If(htParameters, New Hashtable)) From {{"@YearID", lYearID}})
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        GetFMS_GL_Calendars.Add(Populate_FMS_GL_Calendar(dtrRow))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The first period that sCondition selects, or an empty one.
    ''' </summary>
    Public Shared Function GetFMS_GL_Calendar(ByVal sCondition As String, ByVal typConnection As IConnectionVars, Optional ByVal htParameters As Hashtable = Nothing) As cls_FMS_GL_Calendar
        Dim lstPeriods As List(Of cls_FMS_GL_Calendar) = GetFMS_GL_Calendars(sCondition, typConnection, -1, htParameters)
        ' Rows come back ordered by PeriodStartDate. For example, a condition that matches periods
        ' starting 1 Jan and 1 Feb returns the January one.
        If lstPeriods.Count > 0 Then Return lstPeriods(0)
        Return New cls_FMS_GL_Calendar
    End Function

    Public Shared Function GetFMS_GL_Calendar(ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_GL_Calendar
        Return GetFMS_GL_Calendar(" WHERE [ID] = @ID", typConnection, New Hashtable From {{"@ID", lGLPeriodID}})
    End Function

    ''' <summary>
    ''' The period's header fields (ID, year, name, dates, status): the same as GetFMS_GL_Calendar.
    ''' </summary>
    Public Shared Function GetBasicDetails(ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars) As cls_FMS_GL_Calendar
        Return GetFMS_GL_Calendar(lGLPeriodID, typConnection)
    End Function

    ''' <summary>
    ''' The GL year of a period (0 when the period is not found).
    ''' </summary>
    Public Shared Function GetGLYearID(ByVal lGLPeriodID As Long, ByVal typConnection As IConnectionVars) As Long
        ' Gives 0 both when the period is missing (empty object) and when its YearID is null
        ' (ISNULL in the select).
        Return GetFMS_GL_Calendar(lGLPeriodID, typConnection).YearID
    End Function

End Class
