' Converts trip plan estimate lines between database rows and cls_TMS_TripPlanEstLine entities.
' Populate_TMS_TripPlanEstLine reads one row of a loaded view into an entity. SaveTripPlanEstLines
' replaces every stored line of a plan: it runs the delete builder and then the insert builder for
' each item of PlanLines, inside a transaction. GetTripPlanEstLines loads the lines through a
' stored grid query, and InitialiseDataView builds an empty table with the same columns for
' binding. Each method catches exceptions, reports them through
' typConnection.chlHandler.Err_Handler and returns a fallback value.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Public Class clsTripPlanEstLine


#Region "Populate Variables"

    ''' <summary>
    ''' Reads row lRow (default 0, the first row) of the view. If the view or its table is Nothing,
    ''' it reports the connector's last error and returns an empty entity. If lRow is past the end,
    ''' it returns an empty entity without reporting. If any assignment fails, the Catch reports it
    ''' and the entity is returned holding only the fields set before the failure.
    ''' </summary>
    Public Shared Function Populate_TMS_TripPlanEstLine(ByVal dtvView As DataView, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_TripPlanEstLine

        Dim typTMS_TripPlanEstLine As New LANTAVIA.Entities.cls_TMS_TripPlanEstLine
        Dim drvRow As DataRowView

        Try

            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typTMS_TripPlanEstLine
            End If

            ' Example: a view with 3 rows and lRow = 3 gives 3 <= 3, so an empty entity comes
            ' back.
            If dtvView.Count <= lRow Then Return typTMS_TripPlanEstLine

            drvRow = dtvView.Item(CInt(lRow))

            typTMS_TripPlanEstLine.ID = drvRow("ID")

            ' Nullable date columns are guarded, so a DBNull leaves the entity's default value in
            ' place instead of failing the cast.
            If IsDBNull(drvRow("LineTime")) = False Then
                typTMS_TripPlanEstLine.LineTime = drvRow("LineTime")
            End If

            ' Calling ToString on DBNull gives an empty string, so a null Location or Notes
            ' becomes "" rather than an error.
            typTMS_TripPlanEstLine.Location = drvRow("Location").ToString()

            typTMS_TripPlanEstLine.BreakTypeID = drvRow("BreakTypeID")

            typTMS_TripPlanEstLine.BreakLength = drvRow("BreakLength")

            typTMS_TripPlanEstLine.CompliesFlag = drvRow("CompliesFlag")

            typTMS_TripPlanEstLine.CompCompliesFlag = drvRow("CompCompliesFlag")

            typTMS_TripPlanEstLine.ReasonID = drvRow("ReasonID")

            typTMS_TripPlanEstLine.Notes = drvRow("Notes").ToString()

            typTMS_TripPlanEstLine.TripPlanID = drvRow("TripPlanID")

            typTMS_TripPlanEstLine.RuleID = drvRow("RuleID")

            If IsDBNull(drvRow("BreachTime")) = False Then
                typTMS_TripPlanEstLine.BreachTime = drvRow("BreachTime")
            End If

            'New
            If IsDBNull(drvRow("DispLineDate")) = False Then
                ' These display and rest columns are only read here. The insert and update
                ' builders never write them back.
                typTMS_TripPlanEstLine._DispLineDate = drvRow("DispLineDate")
            End If

            If IsDBNull(drvRow("DispLineTime")) = False Then
                typTMS_TripPlanEstLine._DispLineTime = drvRow("DispLineTime")
            End If

            If IsDBNull(drvRow("EndRestTime")) = False Then
                typTMS_TripPlanEstLine._EndRestTime = drvRow("EndRestTime")
            End If

            drvRow = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_TripPlanEstLine

    End Function

#End Region

#Region "Save Functions"

    ''' <summary>
    ''' Returns True only if the delete, every insert and (when the transaction is opened here) the
    ''' commit all succeed. It sets TripPlanID on each of the caller's PlanLines items. LineTime and
    ''' BreachTime are converted to UTC from the plan's _DriverTimeZoneID. With an empty PlanLines,
    ''' only the delete runs, so the plan is left with no stored lines.
    ''' </summary>
    Public Shared Function SaveTripPlanEstLines(ByVal typTripPlan As cls_TMS_TripPlan, ByVal typConnection As IConnectionVars) As Boolean

        Dim bReturn As Boolean
        ' True only when this method opened the transaction. Only then does it commit or roll
        ' back; otherwise the caller's transaction decides the outcome.
        Dim bIsTxnLocal As Boolean = False
        Dim strSQL As String

        Try

            strSQL = ""

            strSQL = GetSQL_Delete_TMS_TripPlanEstLine(typTripPlan.ID, typConnection)
            ' Each statement goes through its own ExecTransaction call. The loop stops at the
            ' first False and returns it. The delete and the inserts run in one transaction (the
            ' caller's, or one opened here), so a failure keeps the stored lines.
            If Not typConnection.dbcConnector.IsInTransaction Then
                bIsTxnLocal = typConnection.dbcConnector.BeginTransaction()
                ' If a transaction cannot be opened, nothing is executed and False is returned.
                If bIsTxnLocal = False Then Return False
            End If
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bReturn = True Then

                For iRow As Integer = 0 To typTripPlan.PlanLines.Count - 1

                    ' Stamps the plan's ID on each line so that new lines are linked to this plan
                    ' when inserted.
                    typTripPlan.PlanLines(iRow).TripPlanID = typTripPlan.ID
                    strSQL = GetSQL_Insert_TMS_TripPlanEstLine(typTripPlan.PlanLines(iRow), typTripPlan._DriverTimeZoneID, typConnection)

                    bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                    ' A failed builder returns the LogCriticalError call, so the line counts as failed.
                    If strSQL.StartsWith("EXEC LogCriticalError ") Then bReturn = False

                    If bReturn = False Then Exit For

                Next iRow

            End If

            ' Example: the delete succeeds and the second insert fails. bReturn is False, so the
            ' local transaction is rolled back and the first insert and the delete are undone. A
            ' failed commit also leads to a rollback. Inside a caller's transaction, False is
            ' returned without rolling back.
            If bIsTxnLocal Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()
                If bReturn = False Then typConnection.dbcConnector.RollbackTransaction()
                bIsTxnLocal = False
            End If

            Return bReturn

        Catch ex As Exception
            ' An exception rolls back only a transaction this method opened.
            If bIsTxnLocal Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "Get SQL Functions"

    ''' <summary>
    ''' Builds one INSERT. ID is left out of the column list, so the table supplies it. LineTime and
    ''' BreachTime are converted from lTimeZoneID to UTC. Numeric fields are appended as they stand,
    ''' BreakLength in the invariant culture.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TripPlanEstLine(ByVal typTMS_TripPlanEstLine As cls_TMS_TripPlanEstLine, ByVal lTimeZoneID As Long, ByVal typConnection As IConnectionVars) As String

        Dim strReturn As String = ""

        Try

            With typTMS_TripPlanEstLine
                strReturn = " INSERT INTO [TMS_TripPlanEstLine] "
                strReturn &= " ( "
                strReturn &= "  [LineTime] "
                strReturn &= ", [Location] "
                strReturn &= ", [BreakTypeID] "
                strReturn &= ", [BreakLength] "
                strReturn &= ", [CompliesFlag] "
                strReturn &= ", [CompCompliesFlag] "
                strReturn &= ", [ReasonID] "
                strReturn &= ", [Notes] "
                strReturn &= ", [TripPlanID] "
                strReturn &= ", [RuleID] "
                strReturn &= ", [BreachTime] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                strReturn &= "  " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Location)
                strReturn &= ", " & .BreakTypeID
                ' Invariant culture keeps the decimal point as "." whatever the machine's locale,
                ' so a break of 1.5 is never written as 1,5, which SQL would read as two values.
                strReturn &= ", " & .BreakLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn &= ", " & .CompliesFlag
                strReturn &= ", " & .CompCompliesFlag
                strReturn &= ", " & .ReasonID
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strReturn &= ", " & .TripPlanID
                strReturn &= ", " & .RuleID
                strReturn &= ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                strReturn &= " ) "
            End With

        Catch ex As Exception
            ' On failure it returns a call to LogCriticalError that names this method instead of
            ' an INSERT. SaveTripPlanEstLines checks for this prefix to treat the line as failed.
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Builds an UPDATE for the single row whose ID equals the entity's ID. It writes the same
    ''' columns, with the same UTC conversion, as the insert builder. TripPlanID is overwritten too,
    ''' so a changed TripPlanID moves the line to another plan. On failure it returns the
    ''' LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TripPlanEstLine(ByVal typTMS_TripPlanEstLine As cls_TMS_TripPlanEstLine, ByVal lTimeZoneID As Long, ByVal typConnection As IConnectionVars) As String

        Dim strReturn As String = ""

        Try

            With typTMS_TripPlanEstLine
                strReturn = " UPDATE [TMS_TripPlanEstLine] "
                strReturn &= " SET "
                strReturn &= "  [LineTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                strReturn &= ", [Location] = " & typConnection.dbcConnector.Str2SQL(.Location)
                strReturn &= ", [BreakTypeID] = " & .BreakTypeID
                strReturn &= ", [BreakLength] = " & .BreakLength.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn &= ", [CompliesFlag] = " & .CompliesFlag
                strReturn &= ", [CompCompliesFlag] = " & .CompCompliesFlag
                strReturn &= ", [ReasonID] = " & .ReasonID
                strReturn &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strReturn &= ", [TripPlanID] = " & .TripPlanID
                strReturn &= ", [RuleID] = " & .RuleID
                strReturn &= ", [BreachTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                strReturn &= .ID
            End With

        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Deletes every line of the plan rather than a single line. SaveTripPlanEstLines runs it first
    ''' so the inserts that follow rebuild the whole set.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlanEstLine(ByVal lTripPlanID As Long, ByVal typConnection As IConnectionVars) As String

        Dim strReturn As String = ""

        Try

            strReturn = " DELETE [TMS_TripPlanEstLine] "
            strReturn &= " WHERE "
            strReturn &= " [TripPlanID] = " & lTripPlanID

        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function

#End Region

#Region "Load Functions"

    ''' <summary>
    ''' Takes the SQL text stored under the grid name grdTripPlanEst and replaces its %LangID%,
    ''' %TripPlanID% and %TimeZoneID% tokens. The query therefore gets the current language, the
    ''' plan and the driver's time zone. It returns Nothing after an exception, and whatever
    ''' GetDataView returns otherwise.
    ''' </summary>
    Public Shared Function GetTripPlanEstLines(ByVal lTripPlanID As Long, ByVal lDriverTimeZoneID As Long, ByVal typConnection As IConnectionVars) As DataView

        Dim dtvReturn As DataView
        Dim strSQL As System.Text.StringBuilder
        Dim typSQLStatement As cls_SQLStatements

        Try

            typSQLStatement = clsGridInfo.GetSQLStatement(" WHERE Name = " & typConnection.dbcConnector.Str2SQL("grdTripPlanEst"), typConnection)

            strSQL = New System.Text.StringBuilder(typSQLStatement.SQL_Statement)
            strSQL.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            strSQL.Replace("%TripPlanID%", lTripPlanID)

            strSQL.Replace("%TimeZoneID%", lDriverTimeZoneID)

            dtvReturn = typConnection.dbcConnector.GetDataView(strSQL.ToString())

            ' The defaults helpers run only when a view with a table came back, so an empty result
            ' is returned as it is.
            If dtvReturn Is Nothing = False AndAlso dtvReturn.Table Is Nothing = False Then
                gcmlFunction.SetDefault(dtvReturn.Table.DataSet, "")
                gcmlFunction.MakeDefault(dtvReturn.Table.DataSet, "")
            End If

            'Return
            Return dtvReturn

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only when the Try block throws, since the Try always returns.
        Return Nothing

    End Function

#End Region

#Region " Initialisation Functions "

    ''' <summary>
    ''' The columns match those read by Populate_TMS_TripPlanEstLine and the grid. Besides the
    ''' stored fields, they include display-only columns such as BreakTypeDesc, ComplyDesc,
    ''' ReasonDesc and TimePeriod. On failure it returns a DataView with no table, which
    ''' Populate_TMS_TripPlanEstLine would report as an error.
    ''' </summary>
    Public Shared Function InitialiseDataView(ByVal typConnection As IConnectionVars) As DataView

        'This function will create and initialise a dataset and datatable
        'to bind to the grid at run time.

        Dim dtsDataSet As DataSet
        Dim dtbDataTable As DataTable
        Dim dtvDataView As DataView

        Try

            dtsDataSet = New DataSet

            dtbDataTable = New DataTable("Table")

            dtbDataTable.Columns.Add(New System.Data.DataColumn("ID", GetType(Int64)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("LineTime", GetType(Date)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("Location", GetType(String)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("BreakTypeID", GetType(Int64)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("BreakLength", GetType(Decimal)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("CompliesFlag", GetType(Integer)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("ReasonID", GetType(Int64)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("Notes", GetType(String)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("TripPlanID", GetType(Long)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("CompCompliesFlag", GetType(Int32)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("BreakTypeDesc", GetType(String)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("DispLineDate", GetType(Date)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("DispLineTime", GetType(Date)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("ComplyDesc", GetType(String)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("ReasonDesc", GetType(String)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("RuleID", GetType(Long)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("BreachTime", GetType(Date)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("TimePeriod", GetType(Decimal)))
            dtbDataTable.Columns.Add(New System.Data.DataColumn("EndRestTime", GetType(Date)))

            'Add Table To DataSet
            dtsDataSet.Tables.Add(dtbDataTable)

            'Create New Dataview
            dtvDataView = New DataView(dtbDataTable)

            gcmlFunction.SetDefault(dtsDataSet, "")

            Return dtvDataView

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return New DataView

    End Function

#End Region

End Class
