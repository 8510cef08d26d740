' Maps rows of the TaskScheduleDayTime table to cls_TaskScheduleDayTime objects, builds the
' INSERT, UPDATE, DELETE and joined SELECT statements for that table, and computes the next date a
' monthly day entry should fire. Reads go through GetSQL_TaskScheduleDayTime, and its aliased
' result columns are exactly what Populate_TaskScheduleDayTime reads, so the two must change
' together. SaveTaskScheduleDayTime replaces all entries of one schedule with a single batch: one
' delete, then one insert per entry. The batch runs in its own transaction or the caller's.
' GetNextTriggerDate starts from the current moment and hands off to GetNextTriggerFromDate, which
' fixes the month, then applies the short-month day action from GetValidDayAction, then the
' weekend action. Errors are reported through typConnection.chlHandler rather than thrown, so
' callers get a default object, date, empty string, False or empty list instead.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums


''' <summary>
''' Holds only Shared members and no fields, so it keeps no state between calls; every database
''' access goes through the IConnectionVars passed in.
''' </summary>
Public Class clsTaskScheduleDayTime
    ''' <summary>
    ''' Copies row lRow of the first table into a new object. The dataset must carry the aliased
    ''' columns of GetSQL_TaskScheduleDayTime (DOWCode, DayActionEnum, WeekendActionEnum and the
    ''' rest), not just the base table's columns. On an empty dataset the object comes back with its
    ''' defaults. On a LogicalError or a conversion failure the error is reported and the object,
    ''' filled up to the failing field, is still returned.
    ''' </summary>
    Public Shared Function Populate_TaskScheduleDayTime(dtsDataset As DataSet, typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TaskScheduleDayTime
        Dim typRetObject As New cls_TaskScheduleDayTime
        Try
            With typConnection
                ' Only a FalseResult (the dataset is not empty) fills the object; LogicalError is
                ' reported, and any other result leaves the defaults untouched.
                Dim lResult As TrueFalseErrorType = .dbcConnector.DatasetIsEmpty(dtsDataset)
                Select Case lResult
                    Case TrueFalseErrorType.FalseResult
                        ' lRow is not range-checked; an index past the last row raises, lands in
                        ' the Catch below and leaves every field at its default.
                        With dtsDataset.Tables(0).Rows(lRow)
                            typRetObject.ID = CLng(.Item("ID"))
                            typRetObject.TaskScheduleID = CLng(.Item("TaskScheduleID"))
                            typRetObject.SchedDay = CInt(.Item("SchedDay"))
                            typRetObject.DayOfWeek = CInt(.Item("DayOfWeek"))
                            typRetObject.TimeFrom = .Item("TimeFrom").ToString
                            typRetObject.TimeTo = .Item("TimeTo").ToString
                            ' The two action IDs are assigned from the raw cell value with no
                            ' explicit conversion, unlike the CLng and CInt fields around them.
                            typRetObject.ShortMonthDayActionID = .Item("ShortMonthDayActionID")
                            typRetObject.WeekendActionID = .Item("WeekendActionID")
                            ' The underscore fields take the translated texts produced by the
                            ' query's ISNULL joins; neither the INSERT nor the UPDATE builder
                            ' writes them back.
                            typRetObject._DOW_Code = .Item("DOWCode").ToString
                            typRetObject._DOW_Description = .Item("DOWDesc").ToString
                            typRetObject._DayActionCode = .Item("DayActionCode").ToString
                            typRetObject._DayActionDesc = .Item("DayActionDesc").ToString
                            typRetObject._WeekendActionCode = .Item("WeekendActionCode").ToString
                            typRetObject._WeekendActionDesc = .Item("WeekendActionDesc").ToString
                            ' Val reads only the leading number of the text and gives 0 when there
                            ' is none, so an odd value becomes 0 instead of raising; the query
                            ' already turns a missing Param row into 0 with ISNULL.
                            typRetObject.ValidWeekendAction = CInt(Val(.Item("WeekendActionEnum").ToString))
                            ' Unlike the weekend action, the day action enum is passed to
                            ' SetValidDayAction instead of being assigned directly.
                            typRetObject.SetValidDayAction(CInt(Val(.Item("DayActionEnum").ToString)))
                        End With
                    Case TrueFalseErrorType.LogicalError
                        ' No exception was thrown at this point, so the connector's last stored
                        ' exception is what gets reported.
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRetObject
    End Function

    ''' <summary>
    ''' Builds the UPDATE keyed on ID and runs it with ExecSQL; the result is that call's Boolean,
    ''' and any failure is also reported.
    ''' </summary>
    Public Shared Function UpdateTaskScheduleDayTime(typTaskScheduleDayTime As cls_TaskScheduleDayTime, typConnection As IConnectionVars) As Boolean
        ' Starting at False means an exception raised before ExecSQL leaves a failing result.
        UpdateTaskScheduleDayTime = False
        Try
            Dim strSQL As String = ""
            With typConnection
                'UPDATE RECORD IN LOOKUP TABLE
                strSQL = GetSQL_Update_TaskScheduleDayTime(typTaskScheduleDayTime, typConnection)
                UpdateTaskScheduleDayTime = .dbcConnector.ExecSQL(strSQL)
                If Not UpdateTaskScheduleDayTime Then
                    ' A False from ExecSQL is reported with the connector's stored exception, and
                    ' False is still returned to the caller.
                    .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return UpdateTaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Same flow as UpdateTaskScheduleDayTime, but with the INSERT. ID is not part of the
    ''' statement, and nothing here reads the new ID back into the object.
    ''' </summary>
    Public Shared Function InsertTaskScheduleDayTime(typTaskScheduleDayTime As cls_TaskScheduleDayTime, typConnection As IConnectionVars) As Boolean
        InsertTaskScheduleDayTime = False
        Try
            Dim strSQL As String = ""
            With typConnection
                'INSERT RECORD IN LOOKUP TABLE
                strSQL = GetSQL_Insert_TaskScheduleDayTime(typTaskScheduleDayTime, typConnection)
                InsertTaskScheduleDayTime = .dbcConnector.ExecSQL(strSQL)
                If Not InsertTaskScheduleDayTime Then
                    .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return InsertTaskScheduleDayTime
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order. Numbers are concatenated as
    ''' they are, and only TimeFrom and TimeTo go through Str2SQL. ID is left out, so the table has
    ''' to supply it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskScheduleDayTime(typTaskScheduleDayTime As cls_TaskScheduleDayTime, typConnection As IConnectionVars) As String
        GetSQL_Insert_TaskScheduleDayTime = ""
        Try
            With typTaskScheduleDayTime
                GetSQL_Insert_TaskScheduleDayTime = " INSERT INTO [TaskScheduleDayTime] "
                GetSQL_Insert_TaskScheduleDayTime &= " ( "
                GetSQL_Insert_TaskScheduleDayTime &= "  [TaskScheduleID] "
                GetSQL_Insert_TaskScheduleDayTime &= ", [SchedDay] "
                GetSQL_Insert_TaskScheduleDayTime &= ", [DayOfWeek] "
                GetSQL_Insert_TaskScheduleDayTime &= ", [TimeFrom] "
                GetSQL_Insert_TaskScheduleDayTime &= ", [TimeTo] "
                GetSQL_Insert_TaskScheduleDayTime &= ", [ShortMonthDayActionID] "
                GetSQL_Insert_TaskScheduleDayTime &= ", [WeekendActionID] "
                GetSQL_Insert_TaskScheduleDayTime &= " ) "
                GetSQL_Insert_TaskScheduleDayTime &= " VALUES "
                GetSQL_Insert_TaskScheduleDayTime &= " ( "
                GetSQL_Insert_TaskScheduleDayTime &= "  " & .TaskScheduleID
                GetSQL_Insert_TaskScheduleDayTime &= ", " & .SchedDay
                ' DayOfWeek goes through CInt here and in the UPDATE, so the column always
                ' receives a whole number.
                GetSQL_Insert_TaskScheduleDayTime &= ", " & CInt(.DayOfWeek)
                GetSQL_Insert_TaskScheduleDayTime &= ", " & typConnection.dbcConnector.Str2SQL(.TimeFrom)
                GetSQL_Insert_TaskScheduleDayTime &= ", " & typConnection.dbcConnector.Str2SQL(.TimeTo)
                GetSQL_Insert_TaskScheduleDayTime &= ", " & .ShortMonthDayActionID
                GetSQL_Insert_TaskScheduleDayTime &= ", " & .WeekendActionID
                GetSQL_Insert_TaskScheduleDayTime &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is still a runnable statement: it executes
            ' LogCriticalError with this method's name in place of a half-built INSERT. A batch
            ' that concatenates it therefore stays syntactically whole.
            GetSQL_Insert_TaskScheduleDayTime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetSQL_Insert_TaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Every editable column is set from the object, and ID is the only key, so the object must
    ''' carry the ID of the row it was read from; with an ID that matches no row, nothing is
    ''' changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskScheduleDayTime(typTaskScheduleDayTime As cls_TaskScheduleDayTime, typConnection As IConnectionVars) As String
        GetSQL_Update_TaskScheduleDayTime = ""
        Try
            With typTaskScheduleDayTime
                GetSQL_Update_TaskScheduleDayTime = " UPDATE [TaskScheduleDayTime] "
                GetSQL_Update_TaskScheduleDayTime &= " SET "
                GetSQL_Update_TaskScheduleDayTime &= "  [TaskScheduleID] = " & .TaskScheduleID
                GetSQL_Update_TaskScheduleDayTime &= ", [SchedDay] = " & .SchedDay
                GetSQL_Update_TaskScheduleDayTime &= ", [DayOfWeek] = " & CInt(.DayOfWeek)
                GetSQL_Update_TaskScheduleDayTime &= ", [TimeFrom] = " & typConnection.dbcConnector.Str2SQL(.TimeFrom)
                GetSQL_Update_TaskScheduleDayTime &= ", [TimeTo] = " & typConnection.dbcConnector.Str2SQL(.TimeTo)
                GetSQL_Update_TaskScheduleDayTime &= ", [ShortMonthDayActionID] = " & .ShortMonthDayActionID
                GetSQL_Update_TaskScheduleDayTime &= ", [WeekendActionID] = " & .WeekendActionID
                GetSQL_Update_TaskScheduleDayTime &= " WHERE "
                GetSQL_Update_TaskScheduleDayTime &= " [ID] "
                GetSQL_Update_TaskScheduleDayTime &= " = "
                GetSQL_Update_TaskScheduleDayTime &= .ID
            End With
        Catch ex As Exception
            ' As in the insert builder, a failure yields the LogCriticalError call in place of the
            ' UPDATE text.
            GetSQL_Update_TaskScheduleDayTime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetSQL_Update_TaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Removes one entry, chosen by the object's ID only; no other field of the object is used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleDayTime(typTaskScheduleDayTime As cls_TaskScheduleDayTime, typConnection As IConnectionVars) As String
        GetSQL_Delete_TaskScheduleDayTime = ""
        Try
            GetSQL_Delete_TaskScheduleDayTime = " DELETE [TaskScheduleDayTime] "
            GetSQL_Delete_TaskScheduleDayTime &= " WHERE "
            GetSQL_Delete_TaskScheduleDayTime &= " [ID] = " & typTaskScheduleDayTime.ID
        Catch ex As Exception
            GetSQL_Delete_TaskScheduleDayTime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetSQL_Delete_TaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Overload that removes every entry of one schedule; SaveTaskScheduleDayTime starts its batch
    ''' with it before re-inserting the list.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskScheduleDayTime(lTaskScheduleID As Long, typConnection As IConnectionVars) As String
        GetSQL_Delete_TaskScheduleDayTime = ""
        Try
            GetSQL_Delete_TaskScheduleDayTime = " DELETE [TaskScheduleDayTime] "
            GetSQL_Delete_TaskScheduleDayTime &= " WHERE [TaskScheduleID] = " & lTaskScheduleID
        Catch ex As Exception
            GetSQL_Delete_TaskScheduleDayTime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetSQL_Delete_TaskScheduleDayTime
    End Function

    ''' <summary>
    ''' The joined query is wrapped in a derived table named TaskScheduleDayTime, so sCondition can
    ''' filter on aliased columns such as DOWCode as well as on base ones. sCondition is appended
    ''' verbatim and must start with WHERE, or be empty for all rows. The ORDER BY follows it, so
    ''' the condition must not bring its own ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_TaskScheduleDayTime(typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_TaskScheduleDayTime = ""
        Try
            GetSQL_TaskScheduleDayTime = " SELECT * FROM ("
            GetSQL_TaskScheduleDayTime &= "   SELECT "
            GetSQL_TaskScheduleDayTime &= "    TSDT.[ID] "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.[TaskScheduleID] "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.[SchedDay] "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.[DayOfWeek] "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.[TimeFrom] "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.[TimeTo] "
            ' Each ISNULL prefers the Param_ML translation for the default language and falls back
            ' to the base Param text when no translation row exists.
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(PDOW_ML.Code,PDOW.Code) AS DOWCode "
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(PDOW_ML.Description,PDOW.Description ) AS DOWDesc "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.ShortMonthDayActionID "
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(PDACTION_ML.Code,PDACTION.Code) AS DayActionCode "
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(PDACTION_ML.Description,PDACTION.Description) AS DayActionDesc "
            ' The numeric enum values come from Param.NumField1; a missing Param row gives 0,
            ' which Populate_TaskScheduleDayTime then passes on.
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(PDACTION.NumField1,0) AS DayActionEnum "
            GetSQL_TaskScheduleDayTime &= "  , TSDT.WeekendActionID "
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(WKACTION_ML.Code,WKACTION.Code) AS WeekendActionCode "
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(WKACTION_ML.Description,WKACTION.Description) AS WeekendActionDesc"
            GetSQL_TaskScheduleDayTime &= "  , ISNULL(WKACTION.NumField1,0) AS WeekendActionEnum"
            GetSQL_TaskScheduleDayTime &= "   FROM [TaskScheduleDayTime] TSDT "
            ' The weekday row is matched on NumField1 against the stored DayOfWeek number, whereas
            ' the two action joins match Param.ID against the stored ID columns.
            GetSQL_TaskScheduleDayTime &= "   LEFT JOIN Param PDOW ON PDOW.NumField1 = TSDT.[DayOfWeek] AND PDOW.Param = 'DAYOFWEEK' "
            ' The same sysInfo.DefaultLanguageID is concatenated into all three Param_ML joins, so
            ' every translated column uses one language.
            GetSQL_TaskScheduleDayTime &= "   LEFT JOIN Param_ML PDOW_ML ON PDOW_ML.ParamID = PDOW.ID AND PDOW_ML.LanguageID = " & sysInfo.DefaultLanguageID.ToString
            GetSQL_TaskScheduleDayTime &= "   LEFT JOIN Param AS PDACTION ON PDACTION.Param = 'SHORT_MONTH_DAY_ACTION' AND PDACTION.ID = TSDT.ShortMonthDayActionID "
            GetSQL_TaskScheduleDayTime &= "   LEFT JOIN Param_ML PDACTION_ML ON PDACTION_ML.ParamID = PDACTION.ID AND PDACTION_ML.LanguageID = " & sysInfo.DefaultLanguageID.ToString
            GetSQL_TaskScheduleDayTime &= "   LEFT JOIN Param AS WKACTION ON WKACTION.Param = 'TASKWEEKENDTYPE' AND WKACTION.ID = TSDT.WeekendActionID "
            GetSQL_TaskScheduleDayTime &= "   LEFT JOIN Param_ML WKACTION_ML ON WKACTION_ML.ParamID = WKACTION.ID AND WKACTION_ML.LanguageID = " & sysInfo.DefaultLanguageID.ToString
            GetSQL_TaskScheduleDayTime &= " ) AS [TaskScheduleDayTime] "
            GetSQL_TaskScheduleDayTime &= sCondition

            ' This order is what GetTaskScheduleDayTime_Lines and the DataView hand back, e.g. day
            ' 1 09:00 before day 1 14:00 before day 15.
            GetSQL_TaskScheduleDayTime &= " ORDER BY SchedDay, DayOfWeek, TimeFrom "
        Catch ex As Exception
            GetSQL_TaskScheduleDayTime = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetSQL_TaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Looks up one entry by ID through the search-clause overload; a missing ID gives a default
    ''' object.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime(lTaskScheduleDayTimeID As Long, typConnection As IConnectionVars) As cls_TaskScheduleDayTime
        GetTaskScheduleDayTime = New cls_TaskScheduleDayTime
        Try
            GetTaskScheduleDayTime = GetTaskScheduleDayTime(" WHERE [ID] = " & lTaskScheduleDayTimeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetTaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Runs the joined SELECT with sSearchClause and maps only the first row, so any further
    ''' matches are ignored.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime(sSearchClause As String, typConnection As IConnectionVars) As cls_TaskScheduleDayTime
        GetTaskScheduleDayTime = New cls_TaskScheduleDayTime
        Try
            Dim strSQL As String = ""
            With typConnection
                strSQL = GetSQL_TaskScheduleDayTime(typConnection, sSearchClause)
                Dim dtsDataset As DataSet = .dbcConnector.GetDataSet(strSQL)
                Dim lResult As TrueFalseErrorType = .dbcConnector.DatasetIsEmpty(dtsDataset)
                Select Case lResult
                    Case TrueFalseErrorType.LogicalError
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case Else
                        ' Case Else also covers an empty result; Populate_TaskScheduleDayTime
                        ' checks emptiness again and then returns a blank object.
                        GetTaskScheduleDayTime = Populate_TaskScheduleDayTime(dtsDataset, typConnection)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetTaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Replaces every stored entry of lTaskScheduleID with the list held by typTaskFrequency, as
    ''' one SQL batch separated by line breaks. With bWithInTxn False the method opens, commits or
    ''' rolls back its own transaction. With True it uses the caller's transaction and leaves commit
    ''' and rollback to the caller.
    ''' </summary>
    Public Shared Function SaveTaskScheduleDayTime(typTaskFrequency As cls_TaskFrequency, lTaskScheduleID As Long, typConnection As IConnectionVars, Optional ByVal bWithInTxn As Boolean = False) As Boolean
        SaveTaskScheduleDayTime = False
        Try
            Dim strSQL As String = ""

            ' The transaction is open before ExecTransaction runs the batch, so the delete and the
            ' inserts succeed or fail together.
            If Not bWithInTxn Then typConnection.dbcConnector.BeginTransaction()

            'First delete all...
            strSQL = GetSQL_Delete_TaskScheduleDayTime(lTaskScheduleID, typConnection) & vbNewLine

            'Re-build all
            If typTaskFrequency.TaskScheduleDayTime.Count > 0 Then
                'Sort in correct order
                Dim clsList As List(Of cls_TaskScheduleDayTime)
                ' Entries are written in day order for day-of-month and enumerated schedules, and
                ' in weekday order for weekly ones; other types keep the list's order. E.g. days
                ' 15, 1, 31 are inserted as 1, 15, 31.
                Select Case typTaskFrequency.ScheduleType
                    Case eTaskScheduleType.Day_Of_Month, eTaskScheduleType.Enumerated_Days
                        clsList = (From x In typTaskFrequency.TaskScheduleDayTime
                            Order By x.SchedDay).ToList
                    Case eTaskScheduleType.Weekly, eTaskScheduleType.Weekly_From_Last_Completion
                        clsList = (From x In typTaskFrequency.TaskScheduleDayTime
                            Order By x.DayOfWeek).ToList
                    Case Else

                        clsList = typTaskFrequency.TaskScheduleDayTime
                End Select

                For Each typScheduleDayTime In clsList
                    ' TaskScheduleID is stamped on each entry before its INSERT is built, so
                    ' entries prepared for a new schedule get the ID passed in.
                    typScheduleDayTime.TaskScheduleID = lTaskScheduleID
                    strSQL &= GetSQL_Insert_TaskScheduleDayTime(typScheduleDayTime, typConnection) & vbNewLine
                Next
            End If

            ' ExecTransaction runs the whole batch. With an empty TaskScheduleDayTime list the
            ' batch holds only the DELETE, so the schedule ends up with no entries.
            SaveTaskScheduleDayTime = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not bWithInTxn Then
                ' The commit runs only after a successful batch, and a failed commit also falls
                ' into the rollback below.
                If SaveTaskScheduleDayTime Then SaveTaskScheduleDayTime = typConnection.dbcConnector.CommitTransaction
                If Not SaveTaskScheduleDayTime Then
                    ' The rollback happens only when this method opened the transaction; the
                    ' failure is then reported with the connector's stored exception.
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            SaveTaskScheduleDayTime = False
        End Try
        Return SaveTaskScheduleDayTime
    End Function

    ''' <summary>
    ''' Returns the schedule's entries as a DataView over the joined SELECT's table, in the query's
    ''' order. On a LogicalError the empty DataView created first comes back, with no table behind
    ''' it.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime_DataView(lTaskScheduleID As Long, typConnection As IConnectionVars) As DataView
        GetTaskScheduleDayTime_DataView = New DataView
        Try
            Dim strSQL As String = ""
            With typConnection
                strSQL = GetSQL_TaskScheduleDayTime(
                                                    typConnection:=typConnection,
                                                    sCondition:=" WHERE [TaskScheduleID] = " & lTaskScheduleID)
                Dim dtsDataSet As DataSet = .dbcConnector.GetDataSet(strSQL)
                Dim lResult As TrueFalseErrorType = .dbcConnector.DatasetIsEmpty(dtsDataSet)
                Select Case lResult
                    Case TrueFalseErrorType.LogicalError
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case Else
                        gcmlFunction.SetDefault(dtsDataSet, "")
                        ' The view wraps the dataset's first table directly, so edits made through
                        ' it change dtsDataSet, which Populate_DayTime can read back through
                        ' Table.DataSet.
                        GetTaskScheduleDayTime_DataView = New DataView(dtsDataSet.Tables(0))
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetTaskScheduleDayTime_DataView
    End Function

    ''' <summary>
    ''' Maps every row of the schedule's joined SELECT into a list, keeping the query's SchedDay,
    ''' DayOfWeek, TimeFrom order; an empty result gives an empty list.
    ''' </summary>
    Public Shared Function GetTaskScheduleDayTime_Lines(lTaskScheduleID As Long, typConnection As IConnectionVars) As List(Of cls_TaskScheduleDayTime)
        GetTaskScheduleDayTime_Lines = New List(Of cls_TaskScheduleDayTime)
        Try
            Dim sCondition As String = " WHERE TaskScheduleID = " & lTaskScheduleID
            Dim strSQL As String = GetSQL_TaskScheduleDayTime(typConnection, sCondition)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim lResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
            Select Case lResult
                Case TrueFalseErrorType.LogicalError
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Exit Function returns the empty list created above without reaching the
                    ' loop.
                    Exit Function
                Case Else

            End Select

            For lIDX As Integer = 0 To dtsDataSet.Tables(0).Rows.Count - 1
                ' Each call re-checks DatasetIsEmpty and builds a fresh object from row lIDX.
                Dim typDOM As cls_TaskScheduleDayTime = Populate_TaskScheduleDayTime(dtsDataSet, typConnection, lIDX)
                GetTaskScheduleDayTime_Lines.Add(typDOM)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetTaskScheduleDayTime_Lines
    End Function

    ''' <summary>
    ''' Turns a DataView holding the joined SELECT's columns into entry objects. Unless
    ''' bSuppressCleanup is True it first deletes placeholder rows, then accepts the table's changes
    ''' and maps every remaining row. When lTaskScheduleID is above 0 it replaces each entry's
    ''' TaskScheduleID. A Nothing view or table, or an error, gives an empty list.
    ''' </summary>
    Public Shared Function Populate_DayTime(eScheduleType As eTaskScheduleType, dtvDataview As DataView, typConnection As IConnectionVars, Optional ByVal lTaskScheduleID As Long = 0, Optional ByVal bSuppressCleanup As Boolean = False) As List(Of cls_TaskScheduleDayTime)
        Populate_DayTime = New List(Of cls_TaskScheduleDayTime)()

        Try
            Dim lstDayTime As New List(Of cls_TaskScheduleDayTime)
            Dim typDayTime As cls_TaskScheduleDayTime
            Dim strFilter As String = String.Empty

            ' A Nothing view returns the empty list created above.
            If dtvDataview Is Nothing Then Exit Function

            'Clean dataview
            If Not bSuppressCleanup Then
                ' The cleanup reaches the rows through Table.DataSet, so the view's table must
                ' belong to a DataSet.
                gcmlFunction.SetDefault(dtvDataview.Table.DataSet, "")
                Select Case eScheduleType
                    ' For enumerated days a row is dropped when either SchedDay is 0 or TimeFrom
                    ' is blank; e.g. a row with SchedDay 5 and an empty TimeFrom is deleted.
                    Case eTaskScheduleType.Enumerated_Days
                        strFilter &= " SchedDay = 0 "
                        strFilter &= " OR TimeFrom = '' "
                        dtvDataview.RowFilter = strFilter
                        ' Deleting index 0 again and again works because a deleted row leaves the
                        ' filtered view, so the count drops by one each pass.
                        Do While dtvDataview.Count > 0
                            dtvDataview.Delete(0)
                        Loop

                        dtvDataview.RowFilter = ""
                    Case Else
                        ' Other schedule types drop a row only when every field is blank: SchedDay
                        ' and DayOfWeek both 0, and DOWCode, TimeFrom and TimeTo all empty. A
                        ' partly filled row survives.
                        strFilter &= " SchedDay = 0 "
                        strFilter &= " AND DayOfWeek = 0 "
                        strFilter &= " AND DOWCode = '' "
                        strFilter &= " AND TimeFrom = '' "
                        strFilter &= " AND TimeTo = '' "
                        dtvDataview.RowFilter = strFilter
                        Do While dtvDataview.Count > 0
                            dtvDataview.Delete(0)
                        Loop

                        ' The filter is cleared so the view the caller holds is no longer
                        ' restricted to the deleted rows.
                        dtvDataview.RowFilter = ""
                End Select

            End If

            With dtvDataview
                If IsNothing(.Table) Then Exit Function
                ' AcceptChanges removes the rows marked deleted from Table.Rows; reading a deleted
                ' row's values raises, so without it the loop below would fail on them.
                .Table.AcceptChanges()

                ' Rows are read through .Table.DataSet at the same index, so the view's table must
                ' be the first table of its DataSet, or another table's rows would be mapped.
                For lIDX = 0 To .Table.Rows.Count - 1
                    typDayTime = Populate_TaskScheduleDayTime(.Table.DataSet, typConnection, lIDX)
                    With typDayTime
                        ' A positive lTaskScheduleID replaces what the row held; 0, the default,
                        ' keeps the row's value.
                        If lTaskScheduleID > 0 Then typDayTime.TaskScheduleID = lTaskScheduleID
                        lstDayTime.Add(typDayTime)
                    End With
                Next
            End With

            Populate_DayTime = lstDayTime

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Computes the next trigger from the current moment, with the month advanced when this month's
    ''' trigger has already gone by. typDOM is passed ByRef, and GetValidDayAction may change its
    ''' day-action fields along the way.
    ''' </summary>
    Public Shared Function GetNextTriggerDate(ByRef typDOM As cls_TaskScheduleDayTime, ByVal typConnection As IConnectionVars) As Date
        GetNextTriggerDate = New Date
        Try
            GetNextTriggerDate = GetNextTriggerFromDate(Date.Now, typDOM, True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return GetNextTriggerDate
    End Function

    ''' <summary>
    ''' Return the next trigger date.
    ''' </summary>
    ''' <param name="dteBASEDate">The reference date (in most cases date + OFFSET, e.g. the computed trigger date from which we must trigger the timetable)</param>
    ''' <param name="typDOM">The DayOfMonth object (must be SINGLE)</param>
    ''' <param name="bIncrementMonthIfBasePassed">If TRUE, and if "next TriggerDate" is passed the base date (e.g. CurrentDate + OFFSET = dteBASEDate)
    ''' the next TriggerDate, must belong to the next month than the BASE date....</param>
    ''' <param name="typConnection">The ConnectionVars object</param>
    ''' <returns>The closest future date which is capable to contain the TriggerDate</returns>
    ''' <remarks></remarks>
    Private Shared Function GetNextTriggerFromDate(ByVal dteBASEDate As Date, ByRef typDOM As cls_TaskScheduleDayTime, ByVal bIncrementMonthIfBasePassed As Boolean, ByVal typConnection As IConnectionVars) As Date
        ' The result is built in three stages on iYear, iMonth and iDay: pick the month (only when
        ' bIncrementMonthIfBasePassed is True), fit the day to a short month by the day action,
        ' then move it off a weekend by the weekend action. The time of day always comes from
        ' GetTimeFromHours and GetTimeFromMinutes. On any error the default Date is returned.
        GetNextTriggerFromDate = New Date
        Try
            With typDOM
                'Trigger settings
                Dim iYear As Integer = dteBASEDate.Year
                Dim iMonth As Integer = dteBASEDate.Month
                ' iDay starts at the scheduled day, which may exceed the length of the month; the
                ' day-action step below settles that before any Date is built from it.
                Dim iDay As Integer = typDOM.SchedDay

                If bIncrementMonthIfBasePassed Then
                    'Check if base date (e.g. CurrentDate + OFFSET) is passed the validated trigger, if found advance to next month
                    'Beware to mantain the same DayAction (exact-day, first-monthdays or last-monthdays)
                    Dim dteTriggerInBASEDateMonth As Date = GetNextTriggerFromDate(New Date(iYear, iMonth, Math.Min(typDOM.SchedDay, Date.DaysInMonth(iYear, iMonth))), typDOM, False, typConnection)

                    ' If the base moment is already past that trigger, the next one belongs to the
                    ' following month; e.g. with SchedDay 15, a base of 20 March 10:00 is past the
                    ' March trigger on the 15th, so iMonth becomes 4.
                    If dteBASEDate > dteTriggerInBASEDateMonth Then
                        'Trigger day must start from next month
                        iMonth = dteBASEDate.Month + 1
                    ElseIf iDay = dteTriggerInBASEDateMonth.Day Then
                        'Same day as the trigger occurred, check time
                        Dim dtetTriggerTime As New Date(iYear, iMonth, 1, .GetTimeFromHours, .GetTimeFromMinutes, 0)
                        If dteTriggerInBASEDateMonth.TimeOfDay > dtetTriggerTime.TimeOfDay Then 'Trigger trespassed current time
                            iMonth = dteBASEDate.Month + 1
                        End If
                    End If

                    ' Month 13 rolls over to January of the next year; the same check follows
                    ' every later iMonth increment, because New Date rejects month 13.
                    If iMonth > 12 Then
                        iMonth = 1
                        iYear = iYear + 1
                    End If
                End If

                ' GetValidDayAction may rewrite the object's day action before its value chooses
                ' how a day past the month's end is handled.
                Select Case GetValidDayAction(typDOM, typConnection)
                    Case eShortMonthDayAction.Only_Specified_Day 'execute only in the months that contain the specified day
                        ' Only_Specified_Day moves forward month by month until one is long
                        ' enough; e.g. SchedDay 31 starting in April moves to May, and SchedDay 30
                        ' starting in February moves to March.
                        Do While Date.DaysInMonth(iYear, iMonth) < iDay
                            iMonth += 1
                            If iMonth > 12 Then
                                iMonth = 1
                                iYear = iYear + 1
                            End If
                        Loop
                    ' Exact_Day and Last_Days both clamp the day to the month's last day; e.g.
                    ' SchedDay 31 in February 2025 becomes 28.
                    Case eShortMonthDayAction.Exact_Day, eShortMonthDayAction.Last_Days 'execute on the last days of month

                        If Date.DaysInMonth(iYear, iMonth) < iDay Then
                            iDay = Date.DaysInMonth(iYear, iMonth)
                        End If

                        ' When the day equals the base date's day number and the base time is at
                        ' or after the trigger time, the trigger moves to the next month with the
                        ' original SchedDay; e.g. SchedDay 10 at 08:00 with a base of 10 May 09:00
                        ' gives 10 June.
                        If iDay = dteBASEDate.Day AndAlso dteBASEDate.TimeOfDay >= (New Date(iYear, iMonth, 1, .GetTimeFromHours, .GetTimeFromMinutes, 0)).TimeOfDay Then
                            iMonth = dteBASEDate.Month + 1
                            iDay = .SchedDay
                            If iMonth > 12 Then
                                iMonth = 1
                                iYear = iYear + 1
                            End If
                        End If

                    ' This action clamps to the day before the month's last; e.g. SchedDay 31 in
                    ' April gives 29. Here the base time must be strictly later than the trigger
                    ' time to move to the next month.
                    Case eShortMonthDayAction.Last_Days_Exclude_Last_Day 'execute on the last days of month, not the last day of the month

                        If Date.DaysInMonth(iYear, iMonth) < iDay Then
                            iDay = Date.DaysInMonth(iYear, iMonth) - 1
                        End If

                        If iDay = dteBASEDate.Day AndAlso dteBASEDate.TimeOfDay > (New Date(iYear, iMonth, 1, .GetTimeFromHours, .GetTimeFromMinutes, 0)).TimeOfDay Then
                            iMonth = dteBASEDate.Month + 1
                            iDay = .SchedDay
                            If iMonth > 12 Then
                                iMonth = 1
                                iYear = iYear + 1
                            End If
                        End If
                    ' First_Days moves a too-short month's trigger to day 1 of the following
                    ' month; e.g. SchedDay 30 in February 2025 gives 1 March.
                    Case eShortMonthDayAction.First_Days 'execute on the first day of the next month if the month is too short
                        If Date.DaysInMonth(iYear, iMonth) < iDay Then
                            iMonth += 1
                            iDay = 1  'Use FIRSTDAY as default
                            If iMonth > 12 Then
                                iMonth = 1
                                iYear = iYear + 1
                            End If
                        End If
                    Case Else
                        ' Any other action value raises; the Catch below reports it and the
                        ' default Date is returned.
                        Throw New Exception("Unmanaged eShortMonthDayAction in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                End Select

                'Validate if actual date is week end, then treat weekend
                If DateIsInWeekend(iYear, iMonth, iDay, typConnection) Then
                    ' Weekend handling runs only when the day chosen so far is a Saturday or
                    ' Sunday; Skip leaves the date where it is.
                    Select Case .ValidWeekendAction
                        Case eTaskWeekendType.Skip

                        ' Forward, e.g. Saturday moves to Monday, crossing into the next month
                        ' when the weekend ends it.
                        Case eTaskWeekendType.Forward
                            Dim dtThis As New Date(iYear, iMonth, iDay)

                            'Jump forward until not week end
                            While DateIsInWeekend(dtThis, typConnection)
                                dtThis = dtThis.AddDays(1)
                            End While
                            iYear = dtThis.Year
                            iMonth = dtThis.Month
                            iDay = dtThis.Day
                        ' Backward, e.g. Sunday moves to Friday, possibly into the previous month.
                        Case eTaskWeekendType.Backward
                            Dim dtThis As New Date(iYear, iMonth, iDay)

                            'Jump BACK until not week end
                            While DateIsInWeekend(dtThis, typConnection)
                                dtThis = dtThis.AddDays(-1)
                            End While
                            iYear = dtThis.Year
                            iMonth = dtThis.Month
                            iDay = dtThis.Day
                        ' Anticipate moves Saturday to Friday and Sunday to Monday, so the shift
                        ' is always one day.
                        Case eTaskWeekendType.Anticipate
                            Dim dtThis As New Date(iYear, iMonth, iDay)

                            'If the day is Sat, go to Fri; if the day is Sun, go to Mon
                            If dtThis.DayOfWeek = DayOfWeek.Saturday Then
                                dtThis = dtThis.AddDays(-1)
                            End If
                            If dtThis.DayOfWeek = DayOfWeek.Sunday Then
                                dtThis = dtThis.AddDays(1)
                            End If

                            iYear = dtThis.Year
                            iMonth = dtThis.Month
                            iDay = dtThis.Day
                        ' Comeback keeps the date inside its month: Saturday the 1st cannot step
                        ' back, so it goes forward two days to Monday the 3rd; Sunday the 30th of
                        ' a 30-day month cannot step forward, so it goes back two days to Friday
                        ' the 28th.
                        Case eTaskWeekendType.Comeback

                            Dim dtThis As New Date(iYear, iMonth, iDay)

                            'If the day is Sat, jump 1 day BACK if stays in the same month, 2 days forward otherwise;
                            'if the day is Sun, jump 1 day forward if stays in the same month, 2 days back otherwise
                            If dtThis.DayOfWeek = DayOfWeek.Saturday Then
                                If dtThis.Month = dtThis.AddDays(-1).Month Then
                                    'If The Date and Date -1 are in the same month, apply "BACKWARD"
                                    dtThis = dtThis.AddDays(-1)
                                Else
                                    'Otherwise apply "FORWARD"
                                    dtThis = dtThis.AddDays(2)
                                End If
                            End If
                            If dtThis.DayOfWeek = DayOfWeek.Sunday Then
                                If dtThis.Month = dtThis.AddDays(1).Month Then
                                    'If The Date and Date +1 are in the same month, apply "FORWARD"
                                    dtThis = dtThis.AddDays(1)
                                Else
                                    'Otherwise apply "BACKWARD"
                                    dtThis = dtThis.AddDays(-2)
                                End If
                            End If

                            iYear = dtThis.Year
                            iMonth = dtThis.Month
                            iDay = dtThis.Day

                        ' None recomputes from the scheduled day of the following month, without
                        ' the month-advance step, and returns that result directly. E.g. a trigger
                        ' on Saturday 15 March restarts from 15 April, and the recursion repeats
                        ' while the result keeps falling on a weekend.
                        Case eTaskWeekendType.None
                            'Go to next month's trigger day (only if valid date...)
                            'VALIDATE THE TRIGGER ON A MONTH BASIS...NOT DAY BY DAY...
                            iDay = .SchedDay

                            'Compute the trigger again starting from next month's trigger day
                            Return GetNextTriggerFromDate(New Date(iYear, iMonth, Math.Min(iDay, Date.DaysInMonth(iYear, iMonth))).AddMonths(1), typDOM, False, typConnection)
                        Case Else
                            Throw New Exception("Unmanaged eTaskWeekendType in " & System.Reflection.MethodBase.GetCurrentMethod.Name)
                    End Select
                End If

                ' The date combines the adjusted parts with the entry's start time, so seconds are
                ' always 0.
                Return New Date(iYear, iMonth, iDay, .GetTimeFromHours, .GetTimeFromMinutes, 0)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return GetNextTriggerFromDate
    End Function
    ''' <summary>
    ''' Overload that builds the Date first; an impossible day such as 30 February raises, is
    ''' reported, and yields False.
    ''' </summary>
    Private Shared Function DateIsInWeekend(ByVal iYear As Integer, ByVal iMonth As Integer, ByVal iDay As Integer, ByVal typConnection As IConnectionVars) As Boolean
        DateIsInWeekend = False
        Try
            DateIsInWeekend = DateIsInWeekend(New Date(iYear, iMonth, iDay), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return DateIsInWeekend
    End Function

    ''' <summary>
    ''' Weekend means Saturday or Sunday only; no holiday calendar is consulted.
    ''' </summary>
    Private Shared Function DateIsInWeekend(ByVal dtThis As Date, ByVal typConnection As IConnectionVars) As Boolean
        DateIsInWeekend = False
        Try
            If dtThis.DayOfWeek = DayOfWeek.Saturday Or dtThis.DayOfWeek = DayOfWeek.Sunday Then DateIsInWeekend = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return DateIsInWeekend
    End Function

    ''' <summary>
    ''' Normalises and returns the day action, changing the object in place. For SchedDay below 29
    ''' or above 31 it is forced to Exact_Day. For 29 to 31 an Exact_Day setting is replaced by
    ''' Last_Days, e.g. SchedDay 30 stored as Exact_Day becomes Last_Days; any other action is kept.
    ''' </summary>
    Public Shared Function GetValidDayAction(typTaskScheduleDayTime As cls_TaskScheduleDayTime, typConnection As IConnectionVars) As eShortMonthDayAction
        With typTaskScheduleDayTime
            If (.SchedDay < 29) Or (.SchedDay > 31) Then
                'When day < 29 or >31 the day action is default to exact day
                ._DayActionEnum = eShortMonthDayAction.Exact_Day
            Else
                If ._DayActionEnum = eShortMonthDayAction.Exact_Day Then
                    'When day is between 29-31: set default day-action: Last_Days if is at its default value = Exact Day
                    ._DayActionEnum = eShortMonthDayAction.Last_Days
                    ' The code and description fields are re-read through prmParameters for the
                    ' new enum's number, one call per field.
                    ._DayActionCode = typConnection.prmParameters.GetParamID("SHORT_MONTH_DAY_ACTION", SearchParam_Types.ID, CInt(._DayActionEnum).ToString, SearchParam_SortByTypes.Code)
                    ._DayActionDesc = typConnection.prmParameters.GetParamID("SHORT_MONTH_DAY_ACTION", SearchParam_Types.ID, CInt(._DayActionEnum).ToString, SearchParam_SortByTypes.Description)
                End If
            End If
            Return ._DayActionEnum
        End With
    End Function
End Class
