' Maps rows of the TMS_DriverPaymtDetail table onto cls_TMS_DriverPaymtDetail objects and builds
' the SQL text that selects, inserts, updates and deletes those rows. Reads run from
' GetDriverPaymtDetail through GetSQL_DriverPaymtDetail to the connector's GetDataSet, and
' Populate_DriverPaymtDetail turns the result into an object. Writes build their statement with a
' GetSQL_ method and run it on the same typConnection.dbcConnector. Updates are wrapped in a
' transaction; inserts are not. Each method catches exceptions and passes them to
' typConnection.chlHandler.Err_Handler. With Option Strict Off, the Object values read from
' DataRow columns convert implicitly when assigned to typed properties.
Option Strict Off
Option Explicit On

Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports CentralHandlerLibrary

''' <summary>
''' Stateless helper: every member is Shared and works only with the object and connection passed
''' in.
''' </summary>
Public Class clsDriverPaymtDetail

    ''' <summary>
    ''' Copies row lRow of the first table into a new object. An empty dataset gives back a default
    ''' object without reporting anything. A failed emptiness check reports the connector's error.
    ''' If lRow is past the last row, the exception is caught and the default object is still
    ''' returned.
    ''' </summary>
    Public Shared Function Populate_DriverPaymtDetail(ByVal dtsDataset As DataSet, _
                                                typConnection As IConnectionVars, _
                                                Optional ByVal lRow As Long = 0) As cls_TMS_DriverPaymtDetail

        Dim typDriverPaymtDetail As New cls_TMS_DriverPaymtDetail

        Try
            Dim dtrRow As DataRow
            Dim etfEmptyDB As LANTAVIA.Enums.TrueFalseErrorType

            ' The connector answers with three states: True means empty, False means there is
            ' data, and Err means the check itself failed.
            etfEmptyDB = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If etfEmptyDB <> TrueFalseErrorType.Err Then
                If etfEmptyDB = TrueFalseErrorType.False Then
                    ' lRow defaults to 0, so callers that pass nothing read the first row.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    ' Only WorkingDate is tested for DBNull. LineNotes and LineTotalCost go
                    ' through ToString, which turns a DBNull into an empty string. The other
                    ' columns are assigned as they come.
                    With typDriverPaymtDetail
                        '*** ID
                        .ID = dtrRow.Item("ID")
                        '*** Parent ID
                        .DriverPaymtHeaderID = dtrRow.Item("DriverPaymtHeaderID")
                        '*** WorkingDate
                        If Not IsDBNull(dtrRow.Item("WorkingDate")) Then
                            ' If the date is null, the object keeps whatever default WorkingDate
                            ' it was built with.
                            .WorkingDate = dtrRow.Item("WorkingDate")
                        End If
                        '*** WorkingHours
                        .WorkingHours = dtrRow.Item("WorkingHours")
                        '*** HourlyRate
                        .HourlyRate = dtrRow.Item("HourlyRate")
                        '*** TypeID
                        .TypeID = dtrRow.Item("TypeID")
                        '*** LineNotes
                        .LineNotes = dtrRow.Item("LineNotes").ToString
                        '*** LineTotalCost
                        .LineTotalCost = dtrRow.Item("LineTotalCost").ToString
                        '*** Override
                        If dtrRow.Item("Override") Then
                            ' The column value is converted to Boolean, and True maps to the Yes
                            ' member of YesNoType. A DBNull here cannot convert to Boolean, so it
                            ' ends up in the Catch block.
                            .Override = YesNoType.Yes
                        Else
                            .Override = YesNoType.No
                        End If
                    End With
                End If
            Else
                ' Reached only for the Err state, which reports the exception stored on the
                ' connector.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        ' Always returns an object, so a caller cannot tell "no row" or "error" apart from a real
        ' row by the return value alone.
        Return typDriverPaymtDetail

    End Function

    ''' <summary>
    ''' Runs Begin, Exec, then Commit on the shared connector. The function-name variable carries
    ''' success through each step. Any False result triggers a rollback and an error report, so the
    ''' caller gets True only when the commit succeeded.
    ''' </summary>
    Public Shared Function UpdateDriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, typConnection As IConnectionVars) As Boolean

        UpdateDriverPaymtDetail = False

        Try
            Dim sSQL As String = ""

            With typConnection
                '*** Start [TMS_DriverPaymtDetail] Transaction
                Call .dbcConnector.BeginTransaction()
                '*** Update [TMS_DriverPaymtDetail]
                sSQL = GetSQL_Update_DriverPaymtDetail(typDriverPaymtDetail, typConnection)
                ' ExecTransaction runs the statement inside the transaction opened just above. It
                ' must come after BeginTransaction.
                UpdateDriverPaymtDetail = .dbcConnector.ExecTransaction(sSQL)

                '*** Commit [TMS_DriverPaymtDetail] Transaction
                If UpdateDriverPaymtDetail Then
                    ' The commit result replaces the exec result, so a failed commit still reaches
                    ' the rollback branch below.
                    UpdateDriverPaymtDetail = .dbcConnector.CommitTransaction()
                End If

                '*** Rollback same Transactions if Error Occurred
                If Not UpdateDriverPaymtDetail Then
                    ' Rollback comes before the report, so the error is raised with the
                    ' transaction already undone.
                    Call .dbcConnector.RollbackTransaction()
                    Call .chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End With

        Catch exError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return UpdateDriverPaymtDetail

    End Function

    ''' <summary>
    ''' Runs a single INSERT directly through ExecSQL with no transaction. Passing an empty AutoID
    ''' makes the statement use the object's own DriverPaymtHeaderID.
    ''' </summary>
    Public Shared Function InsertDriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, typConnection As IConnectionVars) As Boolean

        InsertDriverPaymtDetail = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DriverPaymtDetail(typDriverPaymtDetail, typConnection, "")

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertDriverPaymtDetail = True
            Else
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return InsertDriverPaymtDetail

    End Function

    ''' <summary>
    ''' Builds an INSERT whose values come from the object. The two numeric fields are formatted
    ''' with InvariantCulture, so 7.5 is written as "7.5". Under a comma-decimal culture it would
    ''' otherwise become "7,5", which SQL would read as two values. Dates and strings are quoted by
    ''' the connector's Date2SQL and Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, _
                                                           typConnection As IConnectionVars, _
                                                           Optional ByVal sSQL_AutoID As String = "") As String

        GetSQL_Insert_DriverPaymtDetail = ""

        Try
            Dim sSQL As String
            Dim typFields As cls_TMS_DriverPaymtDetail
            typFields = typDriverPaymtDetail

            ' ID is not in the column list, so the statement leaves it to the database. The value
            ' order below must stay in step with this column order.
            sSQL = " INSERT INTO [TMS_DriverPaymtDetail] "
            sSQL &= " ( "
            sSQL &= "  [DriverPaymtHeaderID] "
            sSQL &= ", [WorkingDate] "
            sSQL &= ", [WorkingHours] "
            sSQL &= ", [HourlyRate] "
            sSQL &= ", [TypeID] "
            sSQL &= ", [Override] "
            sSQL &= ", [LineNotes] "
            sSQL &= ", [LineTotalCost] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            ' When sSQL_AutoID is not empty, its text is spliced in verbatim as the header value,
            ' so the caller can supply any SQL expression in place of the object's
            ' DriverPaymtHeaderID.
            If sSQL_AutoID <> "" Then
                sSQL &= "  " & sSQL_AutoID
            Else
                sSQL &= "  " & typFields.DriverPaymtHeaderID
            End If
            '*** WorkingDate
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(typFields.WorkingDate)
            '*** WorkingHours
            sSQL &= ", " & Convert.ToString(typFields.WorkingHours, System.Globalization.CultureInfo.InvariantCulture)
            '*** HourlyRate
            sSQL &= ", " & Convert.ToString(typFields.HourlyRate, System.Globalization.CultureInfo.InvariantCulture)
            '*** TypeID
            sSQL &= ", " & typFields.TypeID
            '*** Override
            sSQL &= ", " & CInt(typFields.Override)
            '*** LineNotes
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typFields.LineNotes)
            '*** LineTotalCost
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typFields.LineTotalCost)
            ' Override is written as CInt of the enum, so the stored number is the enum member's
            ' underlying value.
            sSQL &= " ) "

            ' Clears only the local alias. The caller's object is untouched.
            typFields = Nothing

            Return sSQL

        Catch exError As Exception
            ' On failure the caller gets a statement that runs the LogCriticalError procedure with
            ' this method's name, not an empty string. Anything that executes the result will log
            ' rather than run the intended SQL.
            GetSQL_Insert_DriverPaymtDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID from the object and targets the single
    ''' row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_DriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, typConnection As IConnectionVars) As String

        GetSQL_Update_DriverPaymtDetail = ""

        Try
            Dim sSQL As String
            Dim typFields As cls_TMS_DriverPaymtDetail
            typFields = typDriverPaymtDetail

            sSQL = " UPDATE [TMS_DriverPaymtDetail] "
            sSQL &= " SET "
            '*** DriverPaymtHeaderID
            sSQL &= "  [DriverPaymtHeaderID] = " & typFields.DriverPaymtHeaderID
            '*** WorkingDate
            sSQL &= ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(typFields.WorkingDate)
            '*** WorkingHours
            sSQL &= ", [WorkingHours] = " & Convert.ToString(typFields.WorkingHours, System.Globalization.CultureInfo.InvariantCulture)
            '*** HourlyRate
            sSQL &= ", [HourlyRate] = " & Convert.ToString(typFields.HourlyRate, System.Globalization.CultureInfo.InvariantCulture)
            '*** TypeID
            sSQL &= ", [TypeID] = " & typFields.TypeID
            '*** Override
            sSQL &= ", [Override] = " & CInt(typFields.Override)
            '*** LineNotes
            sSQL &= ", [LineNotes] = " & typConnection.dbcConnector.Str2SQL(typFields.LineNotes)
            '*** LineTotalCost
            sSQL &= ", [LineTotalCost] = " & typConnection.dbcConnector.Str2SQL(typFields.LineTotalCost)
            ' The key comes from typFields.ID. If no row has that ID, the statement matches
            ' nothing.
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typFields.ID

            typFields = Nothing

            Return sSQL

        Catch exError As Exception
            GetSQL_Update_DriverPaymtDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Same shape as GetSQL_Update_DriverPaymtDetail, but it leaves LineNotes and LineTotalCost
    ''' unchanged. WorkingHours and HourlyRate are joined with the default string conversion, which
    ''' follows the current culture rather than InvariantCulture.
    ''' </summary>
    Public Shared Function GetSQL_Update_DriverPaymtDetail_NonML(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, typConnection As IConnectionVars) As String

        GetSQL_Update_DriverPaymtDetail_NonML = ""

        Try
            Dim sSQL As String
            Dim typFields As cls_TMS_DriverPaymtDetail
            typFields = typDriverPaymtDetail

            sSQL = " UPDATE [TMS_DriverPaymtDetail] "
            sSQL &= " SET "
            '*** DriverPaymtHeaderID
            sSQL &= "  [DriverPaymtHeaderID] = " & typFields.DriverPaymtHeaderID
            '*** WorkingDate
            sSQL &= ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(typFields.WorkingDate)
            '*** WorkingHours
            sSQL &= ", [WorkingHours] = " & typFields.WorkingHours
            '*** HourlyRate
            sSQL &= ", [HourlyRate] = " & typFields.HourlyRate
            '*** TypeID
            sSQL &= ", [TypeID] = " & typFields.TypeID
            '*** Override
            sSQL &= ", [Override] = " & CInt(typFields.Override)
            ' Targets one row by the object's ID, as in the full update.
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typFields.ID

            typFields = Nothing

            Return sSQL

        Catch exError As Exception
            GetSQL_Update_DriverPaymtDetail_NonML = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE for the one detail row whose ID matches the object.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DriverPaymtDetail(ByVal typDriverPaymtDetail As cls_TMS_DriverPaymtDetail, _
                                                           typConnection As IConnectionVars) As String

        GetSQL_Delete_DriverPaymtDetail = ""

        Try
            Dim sSQL As String

            ' T-SQL accepts DELETE without FROM, so this removes rows from the named table.
            sSQL = " DELETE [TMS_DriverPaymtDetail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDriverPaymtDetail.ID

            Return sSQL

        Catch exError As Exception
            GetSQL_Delete_DriverPaymtDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Overload keyed on the parent: it removes every detail line belonging to the given header ID
    ''' in one statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DriverPaymtDetail(ByVal lDriverPaymtHeaderID As Long, _
                                                           typConnection As IConnectionVars) As String

        GetSQL_Delete_DriverPaymtDetail = ""

        Try
            Dim sSQL As String

            sSQL = " DELETE [TMS_DriverPaymtDetail] "
            sSQL &= " WHERE "
            sSQL &= " [DriverPaymtHeaderID] = " & lDriverPaymtHeaderID

            Return sSQL

        Catch exError As Exception
            GetSQL_Delete_DriverPaymtDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a SELECT of all columns in the order Populate_DriverPaymtDetail reads them by name.
    ''' sCondition is appended verbatim, so it must begin with a space and its own keyword, as in "
    ''' WHERE [ID] = 5". An empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_DriverPaymtDetail(ByVal sCondition As String, typConnection As IConnectionVars) As String

        GetSQL_DriverPaymtDetail = ""

        Try
            Dim sSQL As String

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [DriverPaymtHeaderID] "
            sSQL &= ", [WorkingDate] "
            sSQL &= ", [WorkingHours] "
            sSQL &= ", [HourlyRate] "
            sSQL &= ", [TypeID] "
            sSQL &= ", [Override] "
            sSQL &= ", [LineNotes] "
            sSQL &= ", [LineTotalCost] "
            sSQL &= " FROM [TMS_DriverPaymtDetail] "
            ' No space or WHERE is added here, so the caller's text decides filtering and
            ' ordering.
            sSQL &= sCondition

            Return sSQL

        Catch exError As Exception
            GetSQL_DriverPaymtDetail = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Turns the numeric ID into a clause such as " WHERE [ID] = 42" and hands it to the String
    ''' overload. Overload resolution picks that one because the argument is a String.
    ''' </summary>
    Public Shared Function GetDriverPaymtDetail(ByVal lDriverPaymtDetailID As Long, typConnection As IConnectionVars) As cls_TMS_DriverPaymtDetail

        GetDriverPaymtDetail = New cls_TMS_DriverPaymtDetail

        Try
            GetDriverPaymtDetail = GetDriverPaymtDetail(" WHERE [ID] = " & lDriverPaymtDetailID, typConnection)
        Catch exError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fetches with the given clause and keeps only the first returned row (lRow 0). Any further
    ''' matching rows are ignored.
    ''' </summary>
    Public Shared Function GetDriverPaymtDetail(ByVal sSearchClause As String, typConnection As IConnectionVars) As cls_TMS_DriverPaymtDetail

        GetDriverPaymtDetail = New cls_TMS_DriverPaymtDetail

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DriverPaymtDetail(sSearchClause, typConnection)
            ' On an exception before this Return, the function falls through and returns the empty
            ' object created above.
            Return Populate_DriverPaymtDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch exError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
