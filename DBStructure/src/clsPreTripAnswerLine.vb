''' <summary>
''' Builds SQL text for the TMS_PreTripAnswerLine table and maps query rows back into
''' cls_TMS_PreTripAnswerLine entities. The GetSQL_ functions only compose strings. Insert, Update
''' and SavePreTripAnswerLines pass those strings to typConnection.dbcConnector for execution.
''' GetPreTripAnswerLines runs the work-diary query and returns a DataView, which
''' Populate_TMS_PreTripAnswerLine reads one row at a time. Every method reports exceptions through
''' typConnection.chlHandler.Err_Handler and then returns a fallback: an entity, False, Nothing, or
''' a LogCriticalError call in place of the SQL.
''' </summary>
Public Class clsPreTripAnswerLine

    ''' <summary>
    ''' lRow is a zero-based row index, and the method returns a new entity whatever happens. For a
    ''' 3-row view with lRow = 3, the test 3 &gt; 3 fails, so a blank entity comes back and no error
    ''' is reported. A view or table that is Nothing reports the connector's last error instead.
    ''' </summary>
    Public Shared Function Populate_TMS_PreTripAnswerLine(ByVal dtvView As DataView, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_TMS_PreTripAnswerLine
        Dim typTmp As New LANTAVIA.Entities.cls_TMS_PreTripAnswerLine

        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                ' CInt cannot overflow here, because Count > lRow already holds. A negative lRow
                ' passes that test, makes Item throw, and lands in the Catch.
                Dim dirRow As DataRowView = dtvView.Item(CInt(lRow))
                With dirRow
                    ' Each field is assigned through an implicit late-bound conversion. A DBNull
                    ' in any column other than GPSAnswerValue throws, so the fields set before it
                    ' stay filled and the partly filled entity is still returned.
                    typTmp.ID = !ID
                    typTmp.LineNo = !LineNo
                    typTmp.QuestionID = !QuestionID
                    typTmp.AnswerValue = !AnswerValue
                    typTmp.PreTripAnswerID = !PreTripAnswerID
                    If Not IsDBNull(!GPSAnswerValue) Then
                        ' Val reads the leading number of the text, and CInt rounds halves to
                        ' even. For example, "12.5" gives 12, "13.5" gives 14, and non-numeric
                        ' text gives 0. On DBNull, the property keeps the entity's own default.
                        typTmp.GPSAnswerValue = CInt(Val(!GPSAnswerValue.ToString))
                    End If
                    typTmp.ManualEditFlag = !ManualEditFlag
                End With
                dirRow = Nothing
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' The Return sits after the Try block, so callers receive an entity even after an
        ' exception.
        Return typTmp

    End Function

    Public Shared Function UpdateTMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As LANTAVIA.Entities.cls_TMS_PreTripAnswerLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Assigning Nothing to a Boolean result gives False, and the exception path returns that
        ' value.
        UpdateTMS_PreTripAnswerLine = Nothing

        Try
            Dim sSQL As String = ""

            ' If the builder fails, it returns the LogCriticalError call text, and ExecSQL runs
            ' that text instead of an update.
            sSQL = GetSQL_Update_TMS_PreTripAnswerLine(typTMS_PreTripAnswerLine, typConnection)

            'execute the command
            UpdateTMS_PreTripAnswerLine = typConnection.dbcConnector.ExecSQL(sSQL)

            'error check
            If Not UpdateTMS_PreTripAnswerLine Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Function
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' ID is not part of the insert, and nothing is read back, so the entity's ID is unchanged
    ''' after this call.
    ''' </summary>
    Public Shared Function InsertTMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As LANTAVIA.Entities.cls_TMS_PreTripAnswerLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        InsertTMS_PreTripAnswerLine = Nothing

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_PreTripAnswerLine(typTMS_PreTripAnswerLine, typConnection)

            'execute the command
            InsertTMS_PreTripAnswerLine = typConnection.dbcConnector.ExecSQL(sSQL)

            'error check
            If Not InsertTMS_PreTripAnswerLine Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Function
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Inserts every answer line of the parent through ExecTransaction and returns True only if the
    ''' last attempted insert succeeded. If AnswerLines is empty, the loop never runs and bSuccess
    ''' keeps its default, so the result is False. If AnswerLines is Nothing, the call throws and
    ''' also returns False.
    ''' </summary>
    Public Shared Function SavePreTripAnswerLines(ByVal typPreTripAnswer As LANTAVIA.Entities.cls_TMS_PreTripAnswer, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim iRow As Integer, bSuccess As Boolean

            'loop through all the answer lines assigning the data structure and saving the line

            For iRow = 0 To typPreTripAnswer.AnswerLines.Count - 1
                ' Stamps the parent ID onto each line so that every insert references it. The
                ' caller's line objects keep the new value afterwards.
                typPreTripAnswer.AnswerLines(iRow).PreTripAnswerID = typPreTripAnswer.ID              'ensure the ids are assigned

                sSQL = GetSQL_Insert_TMS_PreTripAnswerLine(typPreTripAnswer.AnswerLines(iRow), typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' Stops at the first failed insert, so later lines are not attempted. Lines
                ' inserted before the failure are not removed by this method.
                If Not bSuccess Then Exit For
            Next

            'return the result of the operation
            SavePreTripAnswerLines = bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            SavePreTripAnswerLines = False
        End Try
    End Function

    ''' <summary>
    ''' Values are appended with &amp; and no quoting or separators beyond ", ". Each property must
    ''' therefore render as text the database accepts as a literal, and the value order must match
    ''' the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As LANTAVIA.Entities.cls_TMS_PreTripAnswerLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Insert_TMS_PreTripAnswerLine = ""

        Try
            With typTMS_PreTripAnswerLine

                GetSQL_Insert_TMS_PreTripAnswerLine = " INSERT INTO [TMS_PreTripAnswerLine] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= " ( "
                GetSQL_Insert_TMS_PreTripAnswerLine &= "  [LineNo] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", [QuestionID] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", [AnswerValue] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", [PreTripAnswerID] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", [GPSAnswerValue] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", [ManualEditFlag] "
                GetSQL_Insert_TMS_PreTripAnswerLine &= " ) "
                GetSQL_Insert_TMS_PreTripAnswerLine &= " VALUES "
                GetSQL_Insert_TMS_PreTripAnswerLine &= " ( "
                GetSQL_Insert_TMS_PreTripAnswerLine &= "  " & .LineNo
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", " & .QuestionID
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", " & .AnswerValue
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", " & .PreTripAnswerID
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", " & .GPSAnswerValue
                GetSQL_Insert_TMS_PreTripAnswerLine &= ", " & .ManualEditFlag
                GetSQL_Insert_TMS_PreTripAnswerLine &= " ) "

            End With

        Catch ex As Exception
            ' On failure the caller receives executable text that calls LogCriticalError with this
            ' method's name, not an empty string.
            GetSQL_Insert_TMS_PreTripAnswerLine = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Overwrites all six data columns of the row whose ID matches the entity. ID itself is never
    ''' changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As LANTAVIA.Entities.cls_TMS_PreTripAnswerLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Update_TMS_PreTripAnswerLine = ""

        Try
            With typTMS_PreTripAnswerLine

                GetSQL_Update_TMS_PreTripAnswerLine = " UPDATE [TMS_PreTripAnswerLine] "
                GetSQL_Update_TMS_PreTripAnswerLine &= " SET "
                GetSQL_Update_TMS_PreTripAnswerLine &= "  [LineNo] = " & .LineNo
                GetSQL_Update_TMS_PreTripAnswerLine &= ", [QuestionID] = " & .QuestionID
                GetSQL_Update_TMS_PreTripAnswerLine &= ", [AnswerValue] = " & .AnswerValue
                GetSQL_Update_TMS_PreTripAnswerLine &= ", [PreTripAnswerID] = " & .PreTripAnswerID
                GetSQL_Update_TMS_PreTripAnswerLine &= ", [GPSAnswerValue] = " & .GPSAnswerValue
                GetSQL_Update_TMS_PreTripAnswerLine &= ", [ManualEditFlag] = " & .ManualEditFlag
                GetSQL_Update_TMS_PreTripAnswerLine &= " WHERE "
                GetSQL_Update_TMS_PreTripAnswerLine &= " [ID] "
                GetSQL_Update_TMS_PreTripAnswerLine &= " = "
                ' The preceding fragment ends with a space, so ID 42 yields "WHERE  [ID]  = 42".
                GetSQL_Update_TMS_PreTripAnswerLine &= .ID

            End With
        Catch ex As Exception
            GetSQL_Update_TMS_PreTripAnswerLine = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Only builds the statement; nothing here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_PreTripAnswerLine(ByVal typTMS_PreTripAnswerLine As LANTAVIA.Entities.cls_TMS_PreTripAnswerLine, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_Delete_TMS_PreTripAnswerLine = ""

        Try
            GetSQL_Delete_TMS_PreTripAnswerLine = " DELETE [TMS_PreTripAnswerLine] "
            GetSQL_Delete_TMS_PreTripAnswerLine &= " WHERE "
            GetSQL_Delete_TMS_PreTripAnswerLine &= " [ID] = " & typTMS_PreTripAnswerLine.ID

        Catch ex As Exception
            GetSQL_Delete_TMS_PreTripAnswerLine = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must begin with a space, as in
    ''' " WHERE [PreTripAnswerID] = 5". An empty condition selects every row. The column list
    ''' matches the fields Populate_TMS_PreTripAnswerLine reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_PreTripAnswerLine(ByVal sCondition As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_TMS_PreTripAnswerLine = ""

        Try

            GetSQL_TMS_PreTripAnswerLine = " SELECT "
            GetSQL_TMS_PreTripAnswerLine &= "  [ID] "
            GetSQL_TMS_PreTripAnswerLine &= ", [LineNo] "
            GetSQL_TMS_PreTripAnswerLine &= ", [QuestionID] "
            GetSQL_TMS_PreTripAnswerLine &= ", [AnswerValue] "
            GetSQL_TMS_PreTripAnswerLine &= ", [PreTripAnswerID] "
            GetSQL_TMS_PreTripAnswerLine &= ", [GPSAnswerValue] "
            GetSQL_TMS_PreTripAnswerLine &= ", [ManualEditFlag] "
            GetSQL_TMS_PreTripAnswerLine &= " FROM [TMS_PreTripAnswerLine] "
            GetSQL_TMS_PreTripAnswerLine &= sCondition

        Catch ex As Exception
            GetSQL_TMS_PreTripAnswerLine = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Public Shared Function GetSQL_WorkDiaryPreTripAnswers(ByVal lWorkDiaryID As Long, lTimeZoneID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_WorkDiaryPreTripAnswers = ""

        Try
            ' A time zone ID of 0 or below skips the lookup, so the default values of a new
            ' cls_TimeZone are passed to the conversion.
            Dim typTimeZone As LANTAVIA.Entities.cls_TimeZone = New LANTAVIA.Entities.cls_TimeZone
            If lTimeZoneID > 0 Then typTimeZone = clsTimeZone.GetTimeZone(lTimeZoneID, True, typConnection)

            GetSQL_WorkDiaryPreTripAnswers = " SELECT "
            GetSQL_WorkDiaryPreTripAnswers &= "  [TMS_PreTripAnswerLine].[ID] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswerLine].[LineNo] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswerLine].[QuestionID] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswerLine].[AnswerValue] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswerLine].[PreTripAnswerID] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswerLine].[GPSAnswerValue] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswerLine].[ManualEditFlag] "
            ' Converts the stored LineTime using the zone ID, offset and DST flag written into the
            ' SQL as text, and returns it under the same column name.
            GetSQL_WorkDiaryPreTripAnswers &= ", dbo.ConvertFromUTCDate([TMS_WorkDiaryLine].[LineTime], " & lTimeZoneID & ", " & typTimeZone.Offset & ", " & typTimeZone.DSTUsedFlag & ") AS [LineTime]"
            GetSQL_WorkDiaryPreTripAnswers &= ", [QA_Question].[Code] AS QuestionCode"
            GetSQL_WorkDiaryPreTripAnswers &= ", [QA_Question].[Question] AS QuestionDesc"
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswer].[QuestionSetID] "
            GetSQL_WorkDiaryPreTripAnswers &= ", [TMS_PreTripAnswer].[VehicleTypeID] "
            GetSQL_WorkDiaryPreTripAnswers &= " FROM [TMS_PreTripAnswerLine] "
            ' The inner joins drop lines without a matching parent answer or work diary line. A
            ' parent referenced by several work diary lines returns its lines once per reference.
            GetSQL_WorkDiaryPreTripAnswers &= " INNER JOIN TMS_PreTripAnswer ON TMS_PreTripAnswer.ID = TMS_PreTripAnswerLine.PreTripAnswerID "
            GetSQL_WorkDiaryPreTripAnswers &= " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = TMS_PreTripAnswerLine.PreTripAnswerID "
            ' The left join keeps lines whose question row is missing, and QuestionCode and
            ' QuestionDesc come back null for them.
            GetSQL_WorkDiaryPreTripAnswers &= " LEFT JOIN QA_Question ON QA_Question.ID = TMS_PreTripAnswerLine.QuestionID "
            GetSQL_WorkDiaryPreTripAnswers &= " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID

            ' Sorts by the unconverted LineTime column and then by LineNo within each answer.
            GetSQL_WorkDiaryPreTripAnswers &= " ORDER BY TMS_WorkDiaryLine.LineTime, [TMS_PreTripAnswerLine].[LineNo] "

        Catch ex As Exception
            GetSQL_WorkDiaryPreTripAnswers = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Deletes every answer line whose parent answer is referenced by any line of the given work
    ''' diary. The TMS_PreTripAnswer rows themselves are left in place.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPreTripAnswerLines(ByVal lWorkDiaryID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        GetSQL_RollbackPreTripAnswerLines = ""

        Try
            GetSQL_RollbackPreTripAnswerLines = " DELETE [TMS_PreTripAnswerLine] FROM [TMS_PreTripAnswerLine] "
            GetSQL_RollbackPreTripAnswerLines &= " INNER JOIN TMS_WorkDiaryLine ON TMS_WorkDiaryLine.PreTripAnswerID = TMS_PreTripAnswerLine.PreTripAnswerID "
            GetSQL_RollbackPreTripAnswerLines &= " WHERE TMS_WorkDiaryLine.WorkDiaryID = " & lWorkDiaryID

        Catch ex As Exception
            GetSQL_RollbackPreTripAnswerLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' The result feeds Populate_TMS_PreTripAnswerLine, with one row per answer line.
    ''' </summary>
    Public Shared Function GetPreTripAnswerLines(lWorkDiaryID As Long, lTimeZoneID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataView
        Try
            Dim dtsTMS_PreTripAnswer As DataSet
            ' Starts as a view with no table, so a Failure result returns it, and Populate then
            ' reports an error because its Table is Nothing.
            Dim dtvTMS_PreTripAnswer As DataView = New DataView
            Dim sSQL As String = ""

            sSQL = GetSQL_WorkDiaryPreTripAnswers(lWorkDiaryID, lTimeZoneID, typConnection)
            dtsTMS_PreTripAnswer = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only a Failure result is treated as an error; any other result goes on to wrap
            ' Tables(0).
            If typConnection.dbcConnector.DatasetIsEmpty(dtsTMS_PreTripAnswer) = LANTAVIA.Enums.TrueFalseErrorType.Failure Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                Call gcmlFunction.SetDefault(dtsTMS_PreTripAnswer, "")

                dtvTMS_PreTripAnswer = New DataView(dtsTMS_PreTripAnswer.Tables(0))
            End If

            Return dtvTMS_PreTripAnswer

        Catch ex As Exception
            ' After an exception the function ends without a Return, so the caller receives
            ' Nothing.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

End Class
