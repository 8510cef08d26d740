' Maps rows of the SalesOrderTemplateSchedule table to cls_SalesOrderTemplateSchedule entities and
' writes them back using SQL text built by string concatenation. Reads build a SELECT, run it
' through the connector's GetDataSet and pass the dataset to
' Populate_SalesOrderTemplateScheduleList, which also loads each schedule's day rows through
' clsSalesOrderTemplateScheduleDays. SaveSalesOrderTemplateSchedule looks up the stored schedule
' by SalesOrderTemplateID and hands off to the insert or update path. Both paths then save the day
' rows, and the update path also deletes stored days that are no longer selected. Each method
' reports exceptions through the connection's handler and returns a default value instead of
' throwing.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' Class related to the SalesOrderTemplateSchedule table
''' </summary>
''' <remarks></remarks>
Public Class clsSalesOrderTemplateSchedule

    ''' <summary>
    ''' Fills a SalesOrderTemplateSchedule List from the given dataset
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_SalesOrderTemplateScheduleList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderTemplateSchedule)

        ' The list is returned as it stands on every path, so callers get an empty list rather
        ' than Nothing on empty data or failure.
        Dim lstRetVal As New List(Of cls_SalesOrderTemplateSchedule)

        Try

            Dim eIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' An empty dataset and a failed one both produce an empty list; only the failure is
            ' reported, using the exception the connector kept, so callers that must tell them
            ' apart have to check DatasetIsEmpty themselves.
            If eIsEmpty = TrueFalseErrorType.Empty Then Return lstRetVal
            If eIsEmpty = TrueFalseErrorType.Error_ Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : Return lstRetVal

            ' Only the first table of the dataset is read.
            For Each drwRow As DataRow In dtsDataset.Tables.Item(0).Rows

                Dim typSalesOrderTemplateSchedule As New cls_SalesOrderTemplateSchedule

                ' These columns are assigned without a DBNull check, so a NULL here raises an
                ' exception; the Catch reports it and the rows already added are still returned.
                typSalesOrderTemplateSchedule.ID = drwRow.Item("ID")
                typSalesOrderTemplateSchedule.SalesOrderTemplateID = drwRow.Item("SalesOrderTemplateID")
                ' A NULL StartDate leaves the entity's default, which
                ' SaveSalesOrderTemplateSchedule later treats as nothing to save.
                If Not IsDBNull(drwRow.Item("StartDate")) Then typSalesOrderTemplateSchedule.StartDate = drwRow.Item("StartDate")
                typSalesOrderTemplateSchedule.FrequencyWeeks = drwRow.Item("FrequencyWeeks")
                typSalesOrderTemplateSchedule.Active = drwRow.Item("Active")
                ' Each row costs one more query for its days; for a row with ID 12 the filter is
                ' "WHERE SalesOrderTemplateScheduleID = 12".
                typSalesOrderTemplateSchedule.Days = clsSalesOrderTemplateScheduleDays.GetSalesOrderTemplateScheduleDaysList(
                    "WHERE SalesOrderTemplateScheduleID = " & drwRow.Item("ID"), typConnection)

                lstRetVal.Add(typSalesOrderTemplateSchedule)

            Next

        Catch ex As Exception
            ' After an exception, the rows added before the failing row are still returned.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstRetVal

    End Function

    ''' <summary>
    ''' Updates the sent SalesOrderTemplateSchedule
    ''' </summary>
    ''' <param name="typSalesOrderTemplateSchedule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSalesOrderTemplateSchedule(ByVal typSalesOrderTemplateSchedule As cls_SalesOrderTemplateSchedule, ByVal typConnection As IConnectionVars) As Boolean
        ' Each later write runs only while this flag is True, so the first failing write skips all
        ' the saves and deletes after it.
        Dim blnRetVal = False

        Try

            Dim strSQL = GetSQL_Update_SalesOrderTemplateSchedule(typSalesOrderTemplateSchedule, typConnection)

            ' The schedule row is written first, and its result gates every day write below.
            blnRetVal = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' These are the weekdays the caller currently has selected on the entity.
            Dim hashSelectedDays = New HashSet(Of Integer)(typSalesOrderTemplateSchedule.Days.Select(Function(x) x.DayOfWeekEnum))
            ' The stored days are read before any day is saved, so this list shows the database as
            ' it was before this update.
            Dim dbDays = clsSalesOrderTemplateScheduleDays.GetSalesOrderTemplateScheduleDaysList(String.Format("WHERE SalesOrderTemplateScheduleID = {0}", typSalesOrderTemplateSchedule.ID), typConnection)
            ' Stored weekdays missing from the selection are marked for deletion. For example,
            ' with Mon, Wed and Fri stored and Mon and Thu selected, Wed and Fri are deleted, Mon
            ' reuses its stored row, and Thu is saved with whatever ID it already carries.
            Dim daysToDelete = dbDays.Where(Function(x) Not hashSelectedDays.Contains(x.DayOfWeekEnum)).ToList

            For Each typDay In typSalesOrderTemplateSchedule.Days
                ' Each day is linked to this schedule even when its save is later skipped.
                typDay.SalesOrderTemplateScheduleID = typSalesOrderTemplateSchedule.ID

                ' Taking the stored row's ID for the same weekday makes the save write to that
                ' row; if several stored rows share a weekday, the first one is used.
                If dbDays.Any(Function(x) x.DayOfWeekEnum = typDay.DayOfWeekEnum) Then
                    typDay.ID = dbDays.Where(Function(x) x.DayOfWeekEnum = typDay.DayOfWeekEnum).First.ID
                End If

                If blnRetVal Then
                    blnRetVal = clsSalesOrderTemplateScheduleDays.SaveSalesOrderTemplateScheduleDays(typDay, typConnection)
                End If
            Next

            ' Deletions run only after all saves have succeeded.
            For Each typDayToRemove In daysToDelete
                If blnRetVal Then
                    strSQL = clsSalesOrderTemplateScheduleDays.GetSQL_Delete_SalesOrderTemplateScheduleDays(typDayToRemove, typConnection)
                    blnRetVal = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            Next

        Catch ex As Exception
            ' On an exception, the connector is asked to roll back before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Inserts the sent SalesOrderTemplateSchedule
    ''' </summary>
    ''' <param name="typSalesOrderTemplateSchedule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSalesOrderTemplateSchedule(ByVal typSalesOrderTemplateSchedule As cls_SalesOrderTemplateSchedule, ByVal typConnection As IConnectionVars) As Boolean
        ' As in the update path, the flag gates each day save after the schedule insert.
        Dim blnRetVal = False

        Try

            Dim strSQL = GetSQL_Insert_SalesOrderTemplateSchedule(typSalesOrderTemplateSchedule, typConnection)
            blnRetVal = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The insert SQL does not return the new key, so the ID is read back by looking up the
            ' schedule by SalesOrderTemplateID, and the first row found is used. If that lookup
            ' returns Nothing, reading .ID throws and the Catch rolls back.
            Dim intSchedID As Long = GetSalesOrderTemplateSchedule("WHERE SalesOrderTemplateID = " & typSalesOrderTemplateSchedule.SalesOrderTemplateID, typConnection).ID

            For Each typDay In typSalesOrderTemplateSchedule.Days
                ' Days carry the looked-up schedule ID, not any ID set on the entity.
                typDay.SalesOrderTemplateScheduleID = intSchedID
                If blnRetVal Then
                    blnRetVal = clsSalesOrderTemplateScheduleDays.SaveSalesOrderTemplateScheduleDays(typDay, typConnection)
                End If
            Next


        Catch ex As Exception
            ' On an exception, the connector is asked to roll back before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Save the sent SalesOrderTemplateSchedule
    ''' </summary>
    ''' <param name="typSalesOrderTemplateSchedule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveSalesOrderTemplateSchedule(ByVal typSalesOrderTemplateSchedule As cls_SalesOrderTemplateSchedule, ByVal typConnection As IConnectionVars) As Boolean
        ' A schedule with no StartDate (the default date) is not written and counts as success.
        If typSalesOrderTemplateSchedule.StartDate = Nothing Then Return True

        'Get the id to work out whether to insert or update
        Dim typExisting = GetSalesOrderTemplateSchedule(String.Format("WHERE SalesOrderTemplateID = {0}", typSalesOrderTemplateSchedule.SalesOrderTemplateID), typConnection)
        ' Nothing means the lookup failed rather than found nothing, so the save stops with False
        ' instead of inserting.
        If typExisting Is Nothing Then Return False
        ' The stored ID replaces any ID the caller set, so the insert-or-update choice depends
        ' only on the database.
        typSalesOrderTemplateSchedule.ID = typExisting.ID

        ' An ID of 0 comes from the empty entity returned when no schedule exists for the
        ' template, and leads to an insert.
        If typSalesOrderTemplateSchedule.ID = 0 Then
            Return InsertSalesOrderTemplateSchedule(typSalesOrderTemplateSchedule, typConnection)
        Else
            Return UpdateSalesOrderTemplateSchedule(typSalesOrderTemplateSchedule, typConnection)
        End If

    End Function

    ''' <summary>
    ''' Get the String that represents the Insert SQL
    ''' </summary>
    ''' <param name="typSalesOrderTemplateSchedule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_SalesOrderTemplateSchedule(ByVal typSalesOrderTemplateSchedule As cls_SalesOrderTemplateSchedule, ByVal typConnection As IConnectionVars) As String
        Dim strRetVal = ""

        Try
            ' Values are appended as text, and only StartDate goes through the connector's
            ' Date2SQL formatting.
            With typSalesOrderTemplateSchedule
                strRetVal = " INSERT INTO [SalesOrderTemplateSchedule] "
                strRetVal &= " ( "
                strRetVal &= "  [SalesOrderTemplateID] "
                strRetVal &= ", [StartDate] "
                strRetVal &= ", [FrequencyWeeks] "
                strRetVal &= ", [Active] "
                strRetVal &= " ) "
                strRetVal &= " VALUES "
                strRetVal &= " ( "
                strRetVal &= "  " & .SalesOrderTemplateID
                strRetVal &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                strRetVal &= ", " & .FrequencyWeeks
                strRetVal &= ", " & .Active
                strRetVal &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the returned SQL runs the LogCriticalError procedure with this method's
            ' name, so the caller's execution logs the problem instead of running a partial
            ' statement.
            strRetVal = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRetVal

    End Function

    ''' <summary>
    ''' Gets the String that represents the Update SQL
    ''' </summary>
    ''' <param name="typSalesOrderTemplateSchedule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_SalesOrderTemplateSchedule(ByVal typSalesOrderTemplateSchedule As cls_SalesOrderTemplateSchedule, ByVal typConnection As IConnectionVars) As String
        Dim strRetVal = ""

        Try

            With typSalesOrderTemplateSchedule
                strRetVal = " UPDATE [SalesOrderTemplateSchedule] "
                strRetVal &= " SET "
                strRetVal &= " [SalesOrderTemplateID] = " & .SalesOrderTemplateID
                strRetVal &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                strRetVal &= ", [FrequencyWeeks] = " & .FrequencyWeeks
                strRetVal &= ", [Active] = " & .Active
                strRetVal &= " WHERE "
                strRetVal &= " [ID] "
                strRetVal &= " = "
                ' The row is matched on ID alone, so the entity's ID must already hold the stored
                ' key, as SaveSalesOrderTemplateSchedule ensures.
                strRetVal &= .ID
            End With

        Catch ex As Exception
            strRetVal = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strRetVal

    End Function

    ''' <summary>
    ''' Gets the String that represents the Delete SQL
    ''' </summary>
    ''' <param name="typSalesOrderTemplateSchedule"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_SalesOrderTemplateSchedule(ByVal typSalesOrderTemplateSchedule As cls_SalesOrderTemplateSchedule, ByVal typConnection As IConnectionVars) As String

        Try

            Dim strRetVal As String = " DELETE [SalesOrderTemplateSchedule] "
            strRetVal &= " WHERE "
            ' Only the schedule row is targeted; its day rows are not touched by this statement.
            strRetVal &= " [ID] = " & typSalesOrderTemplateSchedule.ID

            Return strRetVal

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' As with the other SQL builders, failure yields a LogCriticalError call naming this
            ' method.
            Return "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
        End Try

    End Function

    ''' <summary>
    ''' Retrieves records on the SalesOrderTemplateSchedule table
    ''' </summary>
    ''' <param name="sCondition"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_SalesOrderTemplateSchedule(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String

        Try

            Dim strRetVal As String = " SELECT "
            strRetVal &= "  [ID] "
            strRetVal &= ", [SalesOrderTemplateID] "
            strRetVal &= ", [StartDate] "
            strRetVal &= ", [FrequencyWeeks] "
            strRetVal &= ", [Active] "
            strRetVal &= " FROM [SalesOrderTemplateSchedule] "
            ' The condition is appended as given after FROM, so it must include its own WHERE
            ' keyword; an empty condition selects every row.
            strRetVal &= sCondition

            Return strRetVal

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
        End Try

    End Function

    ''' <summary>
    ''' Get SalesOrderTemplateSchedule entity
    ''' </summary>
    ''' <param name="lSalesOrderTemplateScheduleID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrderTemplateSchedule(ByVal lSalesOrderTemplateScheduleID As Long, ByVal typConnection As IConnectionVars) As cls_SalesOrderTemplateSchedule

        ' This starting value is replaced by the string overload's result, which can be Nothing.
        Dim typRetVal As New cls_SalesOrderTemplateSchedule

        Try

            ' An ID of 5 gives the clause " WHERE [ID] = 5".
            typRetVal = GetSalesOrderTemplateSchedule(" WHERE [ID] = " & lSalesOrderTemplateScheduleID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRetVal

    End Function

    ''' <summary>
    ''' Get a SalesOrderTemplateSchedule from the sent parameter
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrderTemplateSchedule(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_SalesOrderTemplateSchedule

        Try

            Dim sSQL = GetSQL_SalesOrderTemplateSchedule(typConnection, sSearchClause)
            Dim dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Populating also loads each schedule's day rows.
            Dim lstSalesOrderTemplateScheduleList = Populate_SalesOrderTemplateScheduleList(dtsDataset, typConnection)

            ' A failed query returns Nothing so that it is not taken for "not found".
            If lstSalesOrderTemplateScheduleList.Count = 0 AndAlso typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error_ Then Return Nothing

            ' When several rows match, only the first is returned.
            If lstSalesOrderTemplateScheduleList.Count > 0 Then
                Return lstSalesOrderTemplateScheduleList.Item(0)
            Else
                ' The empty entity has ID 0, which SaveSalesOrderTemplateSchedule reads as
                ' "insert".
                Return New cls_SalesOrderTemplateSchedule
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Nothing is returned only after an exception or a failed query. A search that finds
        ' nothing returns an empty entity instead.
        Return Nothing

    End Function

    ''' <summary>
    ''' Get a SalesOrderTemplateSchedule list base on the sent parameter
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSalesOrderTemplateScheduleList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_SalesOrderTemplateSchedule)
        ' On an exception, this empty list is returned.
        Dim lstRetVal As New List(Of cls_SalesOrderTemplateSchedule)

        Try

            Dim sSQL = GetSQL_SalesOrderTemplateSchedule(typConnection, sSearchClause)
            ' A failed query and an empty result both give an empty list here, because
            ' Populate_SalesOrderTemplateScheduleList reports the failure but returns no rows.
            lstRetVal = Populate_SalesOrderTemplateScheduleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstRetVal

    End Function


End Class
