' Looks up pick-job status parameters and reads and writes production line calendar periods.
' Status lookups filter one cached, shared DataView. Calendar methods build SQL text by
' concatenation, run it through the connection's connector, and map the rows of the first returned
' table onto calendar entities. Inserts and updates wrap one generated statement in a begin,
' execute and commit sequence, and roll back when any step fails. Errors go to the connection's
' handler instead of being thrown, so callers get defaults such as "", the Null status, an empty
' entity, False, or a logging statement.
Imports LANTAVIA.Entities.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports DBConnector
Imports LANTAVIA.Entities
Imports System.Data
Imports LANTAVIA.Enums
Imports System.Globalization
Imports DevExpress.XtraSplashScreen


''' <summary>
''' Translates between pick-job status enum values, the parameter rows that describe them, and those
''' rows' IDs, using one view shared by every caller.
''' </summary>
Public Class clsPickJobStatusVar
    ''' <summary>
    ''' Loaded on the first lookup and kept for the life of the process. Both lookups overwrite its
    ''' RowFilter, so the filter left on it is whatever the most recent call set.
    ''' </summary>
    Private Shared _dtvView As DataView

    ''' <summary>
    ''' If loading throws, the field stays Nothing, so the next lookup tries to load again.
    ''' </summary>
    Private Shared Sub LoadData(typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("MFG_PICK_JOB_STATUS")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value of the column whose name matches eField's member name; the default reads
    ''' the "Description" column. The result is "" when the view cannot be loaded, no row matches,
    ''' or an error occurs.
    ''' </summary>
    Public Shared Function GetValue(eStatus As ePickJobStatus, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional eField As ReturnTypes = ReturnTypes.Description) As String
        Dim sResult = ""
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            ' The view can still be Nothing here when LoadData failed. Returning at this point
            ' avoids a null reference on the filter line.
            If _dtvView Is Nothing Then Return ""
            ' Concatenating the enum gives its numeric value, so a status whose value is 3
            ' produces the filter "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & eStatus
            ' Only the first matching row is read. Its column value is converted implicitly to the
            ' String result.
            If (_dtvView.Count > 0) Then sResult = _dtvView.Item(0)(eField.ToString)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Reverse lookup: finds the parameter row by its ID and returns that row's NumField1 as the
    ''' enum. Gives ePickJobStatus.Null when the row is missing or an error occurs.
    ''' </summary>
    Public Shared Function GetEnumValue(lStatusID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As ePickJobStatus
        Dim eResult = ePickJobStatus.Null
        Try
            If _dtvView Is Nothing Then LoadData(typConnection)
            If _dtvView Is Nothing Then Return ePickJobStatus.Null
            ' Replaces any filter that GetValue left on the shared view, so each lookup starts
            ' from its own filter.
            _dtvView.RowFilter = "ID = " & lStatusID
            If (_dtvView.Count > 0) Then eResult = CType(_dtvView.Item(0)("NumField1"), ePickJobStatus)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return eResult
    End Function
End Class
#Region "Calendar"
''' <summary>
''' Moves production line calendar periods between the MFG_ProductionLineCalendar table and
''' cls_MFG_ProductionLineCalendar objects. It also builds the SQL used to change them and answers
''' queries about them.
''' </summary>
Public Class clsMFGProductionLineCalendar

    ''' <summary>
    ''' Maps every row of the first table to an entity. An empty dataset gives an empty list, and a
    ''' connector error is reported and also gives an empty list. If a row fails to convert, the
    ''' rows mapped before it are still returned. iRow does not affect the result.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCalendarList(dtsDataset As DataSet, typConnection As IConnectionVars, Optional iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCalendar)
        Dim lstMFG_ProductionLineCalendar As New List(Of cls_MFG_ProductionLineCalendar)
        Dim typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar
        Dim dtrRow As DataRow
        Dim eRetVal As TrueFalseErrorType

        Try
            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal
                Case TrueFalseErrorType.Any_Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                Case TrueFalseErrorType.False
                    For Each dtrRow In dtsDataset.Tables(0).Rows
                        typMFG_ProductionLineCalendar = New cls_MFG_ProductionLineCalendar
                        typMFG_ProductionLineCalendar.ID = CType(dtrRow.Item("ID"), Long)
                        typMFG_ProductionLineCalendar.ProductionLineYearID = CType(dtrRow.Item("ProductionLineYearID"), Long)
                        typMFG_ProductionLineCalendar.PeriodCode = dtrRow.Item("PeriodCode").ToString
                        ' A NULL date leaves the property at its default value instead of failing
                        ' the cast.
                        If Not IsDBNull(dtrRow.Item("PeriodStartDate")) Then typMFG_ProductionLineCalendar.PeriodStartDate = CType(dtrRow.Item("PeriodStartDate"), Date)
                        If Not IsDBNull(dtrRow.Item("PeriodEndDate")) Then typMFG_ProductionLineCalendar.PeriodEndDate = CType(dtrRow.Item("PeriodEndDate"), Date)
                        typMFG_ProductionLineCalendar.PeriodName = dtrRow.Item("PeriodName").ToString
                        typMFG_ProductionLineCalendar.PeriodShortName = dtrRow.Item("PeriodShortName").ToString
                        typMFG_ProductionLineCalendar.PeriodStatusID = CType(dtrRow.Item("PeriodStatusID"), Long)

                        ' These two are assigned without the explicit casts used in the single-row
                        ' version, so they depend on implicit conversion from the column values.
                        typMFG_ProductionLineCalendar.DefaultDailyQty = dtrRow.Item("DefaultDailyQty")
                        typMFG_ProductionLineCalendar.DefaultDailyStages = dtrRow.Item("DefaultDailyStages")
                        lstMFG_ProductionLineCalendar.Add(typMFG_ProductionLineCalendar)
                        dtrRow = Nothing
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return lstMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Maps only the row at index iRow. If the index is out of range or the dataset is empty, the
    ''' entity comes back with whatever fields were set before that point, or with none set.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCalendar(dtsDataset As DataSet, typConnection As IConnectionVars, iRow As Integer) As cls_MFG_ProductionLineCalendar
        Dim typMFG_ProductionLineCalendar As New cls_MFG_ProductionLineCalendar
        Dim dtrRow As DataRow
        Dim eRetVal As TrueFalseErrorType

        Try
            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal
                Case TrueFalseErrorType.Any_Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                Case TrueFalseErrorType.False
                    dtrRow = dtsDataset.Tables(0).Rows(iRow)
                    typMFG_ProductionLineCalendar.ID = CType(dtrRow.Item("ID"), Long)
                    typMFG_ProductionLineCalendar.ProductionLineYearID = CType(dtrRow.Item("ProductionLineYearID"), Long)
                    typMFG_ProductionLineCalendar.PeriodCode = dtrRow.Item("PeriodCode").ToString
                    If Not IsDBNull(dtrRow.Item("PeriodStartDate")) Then typMFG_ProductionLineCalendar.PeriodStartDate = CType(dtrRow.Item("PeriodStartDate"), Date)
                    If Not IsDBNull(dtrRow.Item("PeriodEndDate")) Then typMFG_ProductionLineCalendar.PeriodEndDate = CType(dtrRow.Item("PeriodEndDate"), Date)
                    typMFG_ProductionLineCalendar.PeriodName = dtrRow.Item("PeriodName").ToString
                    typMFG_ProductionLineCalendar.PeriodShortName = dtrRow.Item("PeriodShortName").ToString
                    typMFG_ProductionLineCalendar.PeriodStatusID = CType(dtrRow.Item("PeriodStatusID"), Long)

                    typMFG_ProductionLineCalendar.DefaultDailyQty = CType(dtrRow.Item("DefaultDailyQty"), Decimal)
                    typMFG_ProductionLineCalendar.DefaultDailyStages = CType(dtrRow.Item("DefaultDailyStages"), Integer)

                    dtrRow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Runs the generated UPDATE inside its own transaction and returns True only when both the
    ''' execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit runs only after a successful execute. Its result replaces bResult, so a
            ' failed commit also falls through to the rollback.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Same sequence as the update. After a failure it also clears the connector's stored error, so
    ''' that error is not reported again by a later call.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As IConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar, typConnection)

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bResult
    End Function

    Public Shared Function GetSQL_Insert_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As IConnectionVars, Optional sSQL_YearID As String = "") As String
        Dim sSQL As String = ""

        Try
            With typMFG_ProductionLineCalendar
                sSQL = " INSERT INTO [MFG_ProductionLineCalendar] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ProductionLineYearID] "
                sSQL = sSQL & ", [PeriodCode] "
                sSQL = sSQL & ", [PeriodStartDate] "
                sSQL = sSQL & ", [PeriodEndDate] "
                sSQL = sSQL & ", [PeriodName] "
                sSQL = sSQL & ", [PeriodShortName] "
                sSQL = sSQL & ", [PeriodStatusID] "
                sSQL = sSQL & ", [DefaultDailyQty] "
                sSQL = sSQL & ", [DefaultDailyStages] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                If sSQL_YearID = "" Then
                    sSQL = sSQL & "  " & .ProductionLineYearID
                Else
                    sSQL = sSQL & "  " & sSQL_YearID
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PeriodCode)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sSQL = sSQL & ", " & .PeriodStatusID
                ' InvariantCulture keeps '.' as the decimal separator, so 12.5 is written as 12.5.
                ' Under a comma culture it would become 12,5, which SQL would read as two values.
                sSQL = sSQL & ", " & .DefaultDailyQty.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .DefaultDailyStages
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On failure the method returns a statement that only calls LogCriticalError with the
            ' method name. A caller that executes it therefore runs no partial INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every column except ID, and ID selects the row. The entity must therefore carry
    ''' its stored ID, or nothing is updated.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typMFG_ProductionLineCalendar
                sSQL = " UPDATE [MFG_ProductionLineCalendar] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProductionLineYearID] = " & .ProductionLineYearID
                sSQL = sSQL & ", [PeriodCode] = " & typConnection.dbcConnector.Str2SQL(.PeriodCode)
                sSQL = sSQL & ", [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodStartDate)
                sSQL = sSQL & ", [PeriodEndDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate)
                sSQL = sSQL & ", [PeriodName] = " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                sSQL = sSQL & ", [PeriodShortName] = " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                sSQL = sSQL & ", [PeriodStatusID] = " & .PeriodStatusID
                sSQL = sSQL & ", [DefaultDailyQty] = " & .DefaultDailyQty.ToString(CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [DefaultDailyStages] = " & .DefaultDailyStages

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only the entity's ID is used. Every other field is ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineCalendar(typMFG_ProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [MFG_ProductionLineCalendar] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typMFG_ProductionLineCalendar.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and a
    ''' clause keyword, for example " WHERE [ID] = 5" or " ORDER BY ...".
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineCalendar(typConnection As IConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ProductionLineYearID] "
            sSQL = sSQL & ", [PeriodCode] "
            sSQL = sSQL & ", [PeriodStartDate] "
            sSQL = sSQL & ", [PeriodEndDate] "
            sSQL = sSQL & ", [PeriodName] "
            sSQL = sSQL & ", [PeriodShortName] "
            sSQL = sSQL & ", [PeriodStatusID] "
            sSQL = sSQL & ", [DefaultDailyQty] "
            sSQL = sSQL & ", [DefaultDailyStages] "

            sSQL = sSQL & " FROM [MFG_ProductionLineCalendar] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Finds the most relevant positive stage count for a production line across all of its years.
    ''' Returns 0 when no row qualifies or on error. The value is returned as Decimal, while the
    ''' single-row mapper reads the same column as Integer.
    ''' </summary>
    Public Shared Function Get_DefaultDailyStages(lProductionLineID As Long, typConnection As IConnectionVars) As Decimal
        Dim decResult As Decimal = 0
        Try
            Dim sSql As String = " select Top 1 DefaultDailyStages from MFG_ProductionLineCalendar CAL "
            sSql &= " JOIN MFG_ProductionLineYear PYR on PYR.ID = CAL.ProductionLineYearID "
            sSql &= " WHERE CAL.DefaultDailyStages > 0 and PYR.ProductionLineID = " & lProductionLineID
            ' Rows from active years come first, then periods that start later, then higher IDs,
            ' so TOP 1 picks the newest period of the active year. For example, an active year's
            ' period outranks a later-starting period from an inactive year.
            sSql &= " Order By PYR.Active DESC, CAL.PeriodStartdate DESC,  CAL.ID DESC "
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            Dim eRet As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Select Case eRet
                Case TrueFalseErrorType.Any_Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return 0
                Case TrueFalseErrorType.True
                    Return 0
            End Select
            ' This line is reached only when the dataset is non-empty, so row 0 exists.
            decResult = CType(dtsData.Tables(0).Rows(0).Item("DefaultDailyStages"), Decimal)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return decResult
    End Function
#End Region

#Region "Common"

    ''' <summary>
    ''' Wraps the search overload with an ID filter. If no row matches, the result is the empty
    ''' entity that overload returns.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendar(lMFG_ProductionLineCalendarID As Long, typConnection As IConnectionVars) As cls_MFG_ProductionLineCalendar
        Dim typMFG_ProductionLineCalendar As New cls_MFG_ProductionLineCalendar

        Try
            typMFG_ProductionLineCalendar = GetMFG_ProductionLineCalendar(" WHERE [ID] = " & lMFG_ProductionLineCalendarID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Returns the first matching period, or a new empty entity when none match. After a caught
    ''' exception the function reaches its end without a Return, so the caller receives Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendar(sSearchClause As String, typConnection As IConnectionVars) As cls_MFG_ProductionLineCalendar
        Dim lstMFG_ProductionLineCalendar As New List(Of cls_MFG_ProductionLineCalendar)
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, sSearchClause)
            lstMFG_ProductionLineCalendar = Populate_MFG_ProductionLineCalendarList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstMFG_ProductionLineCalendar.Count > 0 Then
                Return lstMFG_ProductionLineCalendar.Item(0)
            Else
                Return New cls_MFG_ProductionLineCalendar
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Same query as the single-item version, but returns every match. The list is empty when
    ''' nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendarList(sSearchClause As String, typConnection As IConnectionVars) As List(Of cls_MFG_ProductionLineCalendar)
        Dim lstMFG_ProductionLineCalendar As New List(Of cls_MFG_ProductionLineCalendar)
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, sSearchClause)
            lstMFG_ProductionLineCalendar = Populate_MFG_ProductionLineCalendarList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return lstMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Returns the periods of one production line year as an array ordered by start date. Each row
    ''' goes through the single-row mapper, which checks the whole dataset for emptiness again on
    ''' every call.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCalendar_ByYearID(lYearID As Long, typConnection As IConnectionVars) As cls_MFG_ProductionLineCalendar()
        Dim typMFG_ProductionLineCalendar() As cls_MFG_ProductionLineCalendar = {}
        Dim sSQL As String = ""
        Dim iPos As Integer
        Dim dtsMFG_ProductionLineCalendar As DataSet

        Try
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, " WHERE [ProductionLineYearID] = " & lYearID & vbNewLine _
                                          & " Order By PeriodStartDate")
            dtsMFG_ProductionLineCalendar = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Starts from an empty array, so a year with no periods returns a zero-length array
            ' rather than Nothing.
            typMFG_ProductionLineCalendar = {}

            ' The array grows by one element per row through ReDim Preserve. If the dataset or its
            ' table is missing, the exception is caught and the elements filled so far are
            ' returned.
            For iPos = 0 To dtsMFG_ProductionLineCalendar.Tables(0).Rows.Count - 1
                ReDim Preserve typMFG_ProductionLineCalendar(iPos)
                typMFG_ProductionLineCalendar(iPos) = Populate_MFG_ProductionLineCalendar(dtsMFG_ProductionLineCalendar, typConnection, iPos)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typMFG_ProductionLineCalendar
    End Function

    ''' <summary>
    ''' Builds an UPDATE that keeps the following period contiguous after this period's end date
    ''' changes. Rows that started one second after the old end now start one second after the new
    ''' end. For example, if the old end was 17:59:59 and the new end is 19:59:59, a row starting at
    ''' 18:00:00 moves to 20:00:00.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNextPeriodStartDate(typMFGProductionLineCalendar As cls_MFG_ProductionLineCalendar, typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typMFGProductionLineCalendar
                sSQL = " UPDATE [MFG_ProductionLineCalendar] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(.PeriodEndDate.AddSeconds(1)) & " "
                sSQL = sSQL & " WHERE "
                ' Rows are matched on start date within the same production line, across all of
                ' its years, and _PeriodEndDate_PreviousValue must still hold the end date before the
                ' edit.
                sSQL = sSQL & " [PeriodStartDate] = " & typConnection.dbcConnector.Date2SQL(._PeriodEndDate_PreviousValue.AddSeconds(1)) & " "
                ' The inner subquery finds the production line that owns this period's year. The
                ' outer subquery then collects every year ID for that line, so the next period can
                ' be found even when it belongs to another year.
                sSQL = sSQL & " AND [ProductionLineYearID] IN (SELECT [ID] FROM [MFG_ProductionLineYear] WHERE [ProductionLineID] = (SELECT [ProductionLineID] FROM [MFG_ProductionLineYear] WHERE [ID] = " & .ProductionLineYearID & ")) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' True when another row already uses sCode as its PeriodCode. The check covers all years and
    ''' lines, because no year filter is applied. Passing the edited row's own ID as lExceptID keeps
    ''' that row from counting as a duplicate of itself.
    ''' </summary>
    Public Shared Function IsExist_MFG_ProductionLineCalendar(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bResult As Boolean = False
        Dim sSQL As String = ""
        Dim dtsDataset As DataSet
        Dim eRetVal As TrueFalseErrorType

        Try
            sSQL = GetSQL_MFG_ProductionLineCalendar(typConnection, " WHERE [PeriodCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            eRetVal = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eRetVal
                Case TrueFalseErrorType.Any_Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        ' Reached only after a caught exception, so errors report that the code does not exist.
        Return bResult
    End Function

#End Region

End Class
