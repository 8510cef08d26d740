' Loads, saves and builds SQL for rows of the MFG_ProductionLineDay table as
' cls_MFG_ProductionLineDay objects. Reads build text with GetSQL_MFG_ProductionLineDay, run it
' through dbcConnector.GetDataSet and map rows with Populate_MFG_ProductionLineDay. Writes build
' text with the GetSQL_ helpers and run it in a BeginTransaction, ExecTransaction, then
' commit-or-rollback sequence on the shared connector. GetMFG_ProductionLineDay_DataView returns
' one row per date of a calendar period, adding rows with ID 0 for dates missing from the table,
' and GetMFG_ProductionLineDayList turns that view into objects, optionally with scheduled counts.
' Errors go to chlHandler.Err_Handler, and the functions return default values instead of
' throwing.
Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities

Public Class clsMFGProductionLineDay

    ''' <summary>
    ''' Maps row iRow of the dataset's first table onto a new object. An empty dataset, an error
    ''' result or an exception all still return an object; an exception after some fields were set
    ''' returns it with only those fields filled.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineDay(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, ByVal iRow As Integer) As cls_MFG_ProductionLineDay
        Dim typMFG_ProductionLineDay As New cls_MFG_ProductionLineDay
        Try
            ' DatasetIsEmpty returns three states; only False (rows present) fills the object,
            ' while True falls through and leaves the default instance.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim typTable As System.Data.DataTable = dtsDataset.Tables(0)
                    Dim typRow As DataRow = typTable.Rows(iRow)

                    typMFG_ProductionLineDay = New cls_MFG_ProductionLineDay
                    typMFG_ProductionLineDay.ID = typRow.Item("ID")
                    typMFG_ProductionLineDay.ProductionLineYearID = typRow.Item("ProductionLineYearID")
                    ' DayDate is the only core column tested for DBNull; a null in any other
                    ' column throws on assignment and ends in the Catch.
                    If Not IsDBNull(typRow.Item("DayDate")) Then
                        typMFG_ProductionLineDay.DayDate = typRow.Item("DayDate")
                    End If
                    typMFG_ProductionLineDay.UnAvailableStatusID = typRow.Item("UnAvailableStatusID")
                    typMFG_ProductionLineDay.DefaultDailyQty = typRow.Item("DefaultDailyQty")
                    typMFG_ProductionLineDay.DefaultDailyStages = typRow.Item("DefaultDailyStages")
                    typMFG_ProductionLineDay.Active = typRow.Item("Active")
                    ' The column is tested first because GetSQL_MFG_ProductionLineDay supplies
                    ' _ScheduledQty as a constant 0, but other result sets, such as the SELECT
                    ' PDay.* rows, do not have it.
                    If dtsDataset.Tables(0).Columns.Contains("_ScheduledQty") Then
                        If Not IsDBNull(typRow.Item("_ScheduledQty")) Then
                            typMFG_ProductionLineDay._ScheduledQty = typRow.Item("_ScheduledQty")
                        End If
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_MFG_ProductionLineDay = typMFG_ProductionLineDay
    End Function

    ''' <summary>
    ''' Saves one day: an ID above zero is treated as an existing row and updated; zero or less
    ''' inserts a new row. Returns True only when both the statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolRetval As Boolean = False
        Dim sSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()
            If typMFG_ProductionLineDay.ID > 0 Then
                sSQL = GetSQL_Update_MFG_ProductionLineDay(typMFG_ProductionLineDay, typConnection)
            Else
                sSQL = GetSQL_Insert_MFG_ProductionLineDay(typMFG_ProductionLineDay, typConnection)
            End If
            ' The commit runs only after the statement succeeds; a failed statement or a failed
            ' commit reaches the rollback below and reports the connector's stored error.
            bolRetval = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bolRetval = True Then
                bolRetval = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bolRetval Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        UpdateMFG_ProductionLineDay = bolRetval
    End Function

    ''' <summary>
    ''' Inserts whatever the ID value. Unlike UpdateMFG_ProductionLineDay, it clears the connector's
    ''' stored error after reporting a failure, so a later GetErrorException call does not return it
    ''' again.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolRetval As Boolean = False
        Dim sSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_MFG_ProductionLineDay(typMFG_ProductionLineDay, typConnection)
            bolRetval = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bolRetval = True Then
                bolRetval = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bolRetval Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        InsertMFG_ProductionLineDay = bolRetval
    End Function

    ''' <summary>
    ''' ID is left out of the column list. A non-empty sSQL_YearID is spliced in verbatim in place
    ''' of the numeric .ProductionLineYearID, so a caller can pass an SQL expression instead of a
    ''' known id.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, ByVal typConnection As IConnectionVars, Optional ByVal sSQL_YearID As String = "") As String
        Dim sRetval As String = ""
        Try
            With typMFG_ProductionLineDay
                sRetval = " INSERT INTO [MFG_ProductionLineDay] "
                sRetval = sRetval & " ( "
                sRetval = sRetval & "  [ProductionLineYearID] "
                sRetval = sRetval & ", [DayDate] "
                sRetval = sRetval & ", [UnAvailableStatusID] "
                sRetval = sRetval & ", [DefaultDailyQty] "
                sRetval = sRetval & ", [DefaultDailyStages] "
                sRetval = sRetval & ", [Active] "
                sRetval = sRetval & " ) "
                sRetval = sRetval & " VALUES "
                sRetval = sRetval & " ( "
                If sSQL_YearID = "" Then
                    sRetval = sRetval & "  " & .ProductionLineYearID
                Else
                    sRetval = sRetval & "  " & sSQL_YearID
                End If
                ' Only the date goes through Date2SQL to become a literal; the numeric fields are
                ' concatenated as their string forms.
                sRetval = sRetval & ", " & typConnection.dbcConnector.Date2SQL(.DayDate)
                sRetval = sRetval & ", " & .UnAvailableStatusID
                sRetval = sRetval & ", " & .DefaultDailyQty
                sRetval = sRetval & ", " & .DefaultDailyStages
                sRetval = sRetval & ", " & .Active
                sRetval = sRetval & " ) "
            End With
        Catch ex As Exception
            ' On exception the returned text calls the LogCriticalError procedure with this
            ' method's name instead of a partial statement, so a caller that executes it runs that
            ' call.
            sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Insert_MFG_ProductionLineDay = sRetval
    End Function

    ''' <summary>
    ''' Rewrites all six data columns of the row whose ID matches .ID; UpdateMFG_ProductionLineDay
    ''' uses it when ID is above zero.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, ByVal typConnection As IConnectionVars) As String
        Dim sRetval As String = ""
        Try
            With typMFG_ProductionLineDay
                sRetval = " UPDATE [MFG_ProductionLineDay] "
                sRetval = sRetval & " SET "
                sRetval = sRetval & "  [ProductionLineYearID] = " & .ProductionLineYearID
                sRetval = sRetval & ", [DayDate] = " & typConnection.dbcConnector.Date2SQL(.DayDate)
                sRetval = sRetval & ", [UnAvailableStatusID] = " & .UnAvailableStatusID
                sRetval = sRetval & ", [DefaultDailyQty] = " & .DefaultDailyQty
                sRetval = sRetval & ", [DefaultDailyStages] = " & .DefaultDailyStages
                sRetval = sRetval & ", [Active] = " & .Active
                sRetval = sRetval & " WHERE "
                sRetval = sRetval & " [ID] "
                sRetval = sRetval & " = "
                sRetval = sRetval & .ID
            End With
        Catch ex As Exception
            sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        GetSQL_Update_MFG_ProductionLineDay = sRetval
    End Function

    ''' <summary>
    ''' Builds a delete that matches the row only by ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineDay(ByVal typMFG_ProductionLineDay As cls_MFG_ProductionLineDay, ByVal typConnection As IConnectionVars) As String
        Dim sRetval As String = ""
        Try
            sRetval = " DELETE [MFG_ProductionLineDay] "
            sRetval = sRetval & " WHERE "
            sRetval = sRetval & " [ID] = " & typMFG_ProductionLineDay.ID
        Catch ex As Exception
            sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_MFG_ProductionLineDay = sRetval
    End Function

    ''' <summary>
    ''' sCondition is appended raw after the FROM clause, so it needs a leading space and a full
    ''' clause, e.g. " WHERE [ID] = 5". The constant 0 column gives Populate a _ScheduledQty column;
    ''' Get_ScheduledQty fills the real count later.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineDay(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRetval As String = ""
        Try
            sRetval = " SELECT "
            sRetval = sRetval & "  [ID] "
            sRetval = sRetval & ", [ProductionLineYearID] "
            sRetval = sRetval & ", [DayDate] "
            sRetval = sRetval & ", [UnAvailableStatusID] "
            sRetval = sRetval & ", [DefaultDailyQty] "
            sRetval = sRetval & ", [DefaultDailyStages] "
            sRetval = sRetval & ", [Active] "
            sRetval = sRetval & ", 0 as _ScheduledQty "
            sRetval = sRetval & " FROM [MFG_ProductionLineDay] "
            sRetval = sRetval & sCondition
        Catch ex As Exception
            sRetval = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_MFG_ProductionLineDay = sRetval
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = 42" for an ID of 42 and uses the search-clause overload; when no row
    ''' matches, the object from the class's default constructor is returned.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDay(ByVal lMFG_ProductionLineDayID As Long, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineDay
        Dim typRetval As New cls_MFG_ProductionLineDay

        Try
            typRetval = GetMFG_ProductionLineDay(" WHERE [ID] = " & lMFG_ProductionLineDayID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetMFG_ProductionLineDay = typRetval
    End Function

    ''' <summary>
    ''' Returns Nothing when the view is Nothing, which happens when the unavailable-status lookup
    ''' fails. It returns an empty array when the view has no rows, and otherwise one object per
    ''' date in view order.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDayList(ByVal typCalendar As cls_MFG_ProductionLineCalendar, ByVal typYear As cls_MFG_ProductionLineYear, ByVal typConnection As IConnectionVars,
                                                        ByVal lFromYearID As Long, Optional lToYearID As Long = 0, Optional bWithScheduled As Boolean = False) As cls_MFG_ProductionLineDay()
        Dim typRetval(-1) As cls_MFG_ProductionLineDay
        Dim typTemp As New cls_MFG_ProductionLineDay
        Dim iRow As Integer
        Dim typCalendarsDV As New DataView
        Dim dtsTemp As DataSet
        Try
            typCalendarsDV = GetMFG_ProductionLineDay_DataView(typCalendar, typYear, typConnection, lFromYearID, lToYearID)
            If typCalendarsDV Is Nothing Then
                GetMFG_ProductionLineDayList = Nothing
                Exit Function
            End If
            dtsTemp = New DataSet
            ' Populate reads Tables(0) of a DataSet, so the view is copied into a new table;
            ' ToTable keeps the view's DayDate sort, so array indices follow date order.
            dtsTemp.Tables.Add(typCalendarsDV.ToTable)
            ReDim typRetval(-1)
            For iRow = 0 To dtsTemp.Tables(0).Rows.Count - 1
                ' Grows the array one slot per row before filling it.
                ReDim Preserve typRetval(iRow)
                typTemp = Populate_MFG_ProductionLineDay(dtsTemp, typConnection, iRow)
                ' Rows fetched for lFromYearID or lToYearID are reassigned to the calendar's year,
                ' and every row is marked active with its scheduled count reset before the
                ' optional lookup.
                typTemp.ProductionLineYearID = typCalendar.ProductionLineYearID
                typTemp._ProductionLineCalendarID = typCalendar.ID
                typTemp.Active = YesNoType.Yes
                typTemp._ScheduledQty = 0
                If bWithScheduled = True Then
                    ' Runs one count query per day, so a period of N days costs N extra queries.
                    Get_ScheduledQty(typTemp, typYear.ProductionLineID, typConnection)
                End If
                typRetval(iRow) = typTemp
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetMFG_ProductionLineDayList = typRetval
    End Function

    ''' <summary>
    ''' Counts the MFG_ProductionSchedule rows for the line whose OnLineDate equals the day's date
    ''' and whose IsCancelled is 0, and writes the count into the ByRef object. The result is always
    ''' True; failures are only reported.
    ''' </summary>
    Public Shared Function Get_ScheduledQty(ByRef typProductionLineDay As cls_MFG_ProductionLineDay, ByVal lProductionLineID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bolRetval As Boolean = True
        Dim sSQL As String
        Dim typDataSet As New DataSet
        Try
            sSQL = " Select COUNT(SCD.ID) as _ScheduledQty From MFG_ProductionSchedule SCD where SCD.ProductionLineID = " & lProductionLineID
            sSQL = sSQL & "and SCD.OnLineDate = " & typConnection.dbcConnector.Date2SQL(typProductionLineDay.DayDate)
            sSQL += " AND SCD.IsCancelled = 0 "
            typDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' COUNT returns a single row even when nothing matches, so this normally stores 0 or
            ' more.
            If typDataSet.Tables(0).Rows.Count > 0 Then
                typProductionLineDay._ScheduledQty = typDataSet.Tables(0).Rows(0).Item("_ScheduledQty")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Get_ScheduledQty = bolRetval
    End Function

    ''' <summary>
    ''' Reads the stored days of the calendar period, with both bounds inclusive. With lToYearID
    ''' above zero it returns that query result as is; otherwise it adds a row for each date in the
    ''' period that has no stored row.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDay_DataView(ByVal typCalendar As cls_MFG_ProductionLineCalendar, ByVal typYear As cls_MFG_ProductionLineYear, ByVal typConnection As IConnectionVars, ByVal lFromYearID As Long, Optional lToYearID As Long = 0) As DataView
        Dim dtvRetval As New DataView
        Dim typTemp As New cls_MFG_ProductionLineDay
        Try
            Dim sSQL As String
            Dim dtsTemp As DataSet
            Dim dtvTemp As DataView
            Dim rowTemp As DataRow
            Dim lDayIndexStartDate As Integer
            Dim dteDayDate As Date
            Dim typUnAvail As cls_UnavailableDates = New cls_UnavailableDates
            Dim iDefaultDailyQty As Integer
            Dim iDefaultDailyStages As Integer
            Dim sWhere As String

            ' These running defaults start from the calendar and may be replaced by values from
            ' stored days while the loop walks forward.
            iDefaultDailyQty = typCalendar.DefaultDailyQty
            iDefaultDailyStages = typCalendar.DefaultDailyStages
            sWhere = " WHERE [ProductionLineYearID] = " & typCalendar.ProductionLineYearID
            ' A positive lFromYearID replaces the calendar's year filter. For example, 7 and 9
            ' give " WHERE (ProductionLineYearID = 7 OR ProductionLineYearID = 9)", while 7 and 7
            ' give only "(ProductionLineYearID = 7)".
            If lFromYearID > 0 Then
                sWhere = " WHERE (ProductionLineYearID = " & lFromYearID
                If lToYearID > 0 And lToYearID <> lFromYearID Then
                    sWhere = sWhere & " OR ProductionLineYearID = " & lToYearID
                End If
                sWhere = sWhere & ")"
            End If
            sWhere = sWhere & " AND [DayDate] >= " & typConnection.dbcConnector.Date2SQL(typCalendar.PeriodStartDate)
            sWhere = sWhere & " AND [DayDate] <= " & typConnection.dbcConnector.Date2SQL(typCalendar.PeriodEndDate)
            ' ORDER BY is part of sCondition because GetSQL_MFG_ProductionLineDay appends the
            ' whole string after FROM.
            sWhere = sWhere & vbNewLine & " Order By DayDate"
            sSQL = GetSQL_MFG_ProductionLineDay(typConnection, sWhere)
            dtvTemp = typConnection.dbcConnector.GetDataSet(sSQL).Tables(0).DefaultView
            ' DataView.Find searches on the sort key, so the DayDate sort must be set before the
            ' gap-filling loop calls Find.
            dtvTemp.Sort = "DayDate"
            ' With a second year, rows of both years can share dates, and the date-based gap
            ' filling is skipped.
            If lToYearID > 0 Then
                GetMFG_ProductionLineDay_DataView = dtvTemp
                Exit Function
            End If
            ' Add missing Days
            dteDayDate = typCalendar.PeriodStartDate.AddDays(-1)
            ' The loop starts one day before PeriodStartDate and adds a day before each check. For
            ' a three-day period it visits days 1, 2 and 3, then stops once the date equals
            ' PeriodEndDate; comparing .Date ignores time parts.
            While dteDayDate.Date < typCalendar.PeriodEndDate.Date
                dteDayDate = dteDayDate.AddDays(1)
                ' Find returns the row index for the date, or -1 when no stored row has it.
                lDayIndexStartDate = dtvTemp.Find(dteDayDate)
                If lDayIndexStartDate >= 0 Then
                    ' When the calendar's default is 0, each stored day with a positive value
                    ' becomes the default for later missing days. For example, a stored 40 makes
                    ' the next gap rows 40, while gaps before the first stored day keep the
                    ' calendar's 0.
                    If typCalendar.DefaultDailyQty = 0 Then
                        If dtvTemp(lDayIndexStartDate).Item("DefaultDailyQty") > 0 Then
                            iDefaultDailyQty = CInt(dtvTemp(lDayIndexStartDate).Item("DefaultDailyQty"))
                        End If
                    End If
                    If typCalendar.DefaultDailyStages = 0 Then
                        If dtvTemp(lDayIndexStartDate).Item("DefaultDailyStages") > 0 Then
                            iDefaultDailyStages = CInt(dtvTemp(lDayIndexStartDate).Item("DefaultDailyStages"))
                        End If
                    End If
                Else
                    ' ID 0 marks the row as not yet stored, so UpdateMFG_ProductionLineDay would
                    ' insert it.
                    rowTemp = dtvTemp.Table.NewRow
                    rowTemp.Item("ID") = 0
                    rowTemp.Item("DayDate") = dteDayDate
                    rowTemp.Item("ProductionLineYearID") = typCalendar.ProductionLineYearID
                    rowTemp.Item("UnAvailableStatusID") = 0
                    rowTemp.Item("DefaultDailyQty") = iDefaultDailyQty
                    rowTemp.Item("DefaultDailyStages") = iDefaultDailyStages
                    rowTemp.Item("Active") = 1
                    ' Looks for the same date on the same production line under any year, highest
                    ' RevisionNumber first. Only UnAvailableStatusID and DefaultDailyQty are
                    ' copied; stages keep the running default.
                    sSQL = " Select TOP 1 PDay.* From MFG_ProductionLineDay PDay "
                    sSQL = sSQL & " Join MFG_ProductionLineYear PYear ON PYear.ID = PDay.ProductionLineYearID "
                    sSQL = sSQL & " WHERE PDay.DayDate = " & typConnection.dbcConnector.Date2SQL(dteDayDate)
                    sSQL = sSQL & " AND PYear.ProductionLineID = " & typYear.ProductionLineID
                    sSQL = sSQL & " Order By RevisionNumber DESC "
                    dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
                    If dtsTemp.Tables(0).Rows.Count > 0 Then
                        Dim rowTemp1 = dtsTemp.Tables(0).Rows(0)
                        rowTemp.Item("UnAvailableStatusID") = rowTemp1.Item("UnAvailableStatusID")
                        rowTemp.Item("DefaultDailyQty") = rowTemp1.Item("DefaultDailyQty")
                    End If
                    ' Without such a row, the status comes from the unavailable-dates lookup with
                    ' WarehouseID 0. A Nothing result aborts the whole method with Nothing, which
                    ' GetMFG_ProductionLineDayList passes on.
                    If dtsTemp.Tables(0).Rows.Count = 0 Then
                        typUnAvail = New cls_UnavailableDates
                        typUnAvail.DateDayUnavail = dteDayDate
                        typUnAvail.WarehouseID = 0
                        typUnAvail = clsUnavailableDates.GetUnavailableStatus_ByDate(typUnAvail, typConnection, True)
                        If typUnAvail Is Nothing Then
                            GetMFG_ProductionLineDay_DataView = Nothing
                            Exit Function
                        End If
                        rowTemp.Item("UnAvailableStatusID") = typUnAvail.UnavailReasonID
                    End If
                    ' Any unavailable status above 0 forces the quantity to 0, including one
                    ' copied from an earlier revision.
                    If rowTemp.Item("UnAvailableStatusID") > 0 Then
                        rowTemp.Item("DefaultDailyQty") = 0
                    End If
                    ' Rows added to the underlying table show up in the sorted view, so later Find
                    ' calls see them.
                    dtvTemp.Table.Rows.Add(rowTemp)
                End If
            End While
            ' AcceptChanges only marks the added rows Unchanged in memory; nothing here writes
            ' them to the database.
            dtvTemp.Table.AcceptChanges()
            dtvTemp.Sort = "DayDate"
            dtvTemp.Table.AcceptChanges()
            dtvRetval = dtvTemp
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' After an exception the method returns the empty DataView created at the start, not
        ' Nothing.
        GetMFG_ProductionLineDay_DataView = dtvRetval
    End Function

    ''' <summary>
    ''' Fills the object from the first returned row only; further rows are ignored, and an empty
    ''' result gives the default object.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineDay(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_MFG_ProductionLineDay
        Dim typRetval As New cls_MFG_ProductionLineDay
        Dim sSQL As String

        Try
            sSQL = GetSQL_MFG_ProductionLineDay(typConnection, sSearchClause)
            typRetval = Populate_MFG_ProductionLineDay(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetMFG_ProductionLineDay = typRetval
    End Function

    Public Shared Function DoesDayHaveQuantity(ByVal dteDate As Date, ByVal typConnection As IConnectionVars) As Boolean
        Dim sSql As String
        Try
            ' TOP 1 is enough because only existence is tested, and no line filter is applied, so
            ' a day on any production line counts.
            sSql = "SELECT TOP 1 MFG_ProductionLineDay.ID FROM MFG_ProductionLineDay "
            sSql = sSql & " INNER JOIN MFG_ProductionLineYear ON MFG_ProductionLineYear.ID = MFG_ProductionLineDay.ProductionLineYearID "
            ' These filters sit in the INNER JOIN's ON clause, which for an inner join removes the
            ' same rows a WHERE would.
            sSql = sSql & " AND MFG_ProductionLineDay.Active = 1 AND MFG_ProductionLineYear.Active = 1 AND MFG_ProductionLineDay.DefaultDailyQty > 0 "
            sSql = sSql & " AND MFG_ProductionLineDay.DayDate = " & typConnection.dbcConnector.Date2SQL(dteDate)
            ' A non-empty result means an active day on dteDate under an active year has a
            ' positive quantity. A lookup error or exception also returns True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSql))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                ' Case Else covers the True result, an empty dataset, meaning no qualifying day
                ' exists.
                Case Else
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

End Class
