' Maps rows of the TMS_QAAnswerLine table to and from cls_TMS_QAAnswerLine entities by building
' SQL text and running it through the connection's dbcConnector. Reads go from GetTMS_QAAnswerLine
' or GetTMS_QAAnswerLines through GetSQL_TMS_QAAnswerLine and GetDataSet into
' Populate_TMS_QAAnswerLine, one call per row. Inserts and updates first build their statement
' with the matching GetSQL_ builder, then hand it to ExecSQL. Every method is Shared and keeps no
' state, so the connection object must be passed on each call. Caught exceptions go to
' chlHandler.Err_Handler and are not rethrown, so callers learn of failure only from a False
' result, an empty entity or a short list.
Option Strict Off
Option Explicit On
Public Class clsTMSQAAnswerLine

    ''' <summary>
    ''' Fills one entity from row lRow of the first table, defaulting to the first row. If an
    ''' exception is raised partway through the With block, the fields assigned before it keep their
    ''' values and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_TMS_QAAnswerLine(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_TMS_QAAnswerLine
        Dim typReturn As New LANTAVIA.Entities.cls_TMS_QAAnswerLine

        Try


            ' Check that the dataset is not empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.ErrorDetected
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case LANTAVIA.Enums.TrueFalseErrorType.True_
                    ' Do nothing here, return the empty answer line object.
                Case LANTAVIA.Enums.TrueFalseErrorType.False_
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Val over ToString turns a DBNull into zero, because DBNull.ToString
                        ' gives an empty string and Val of that is 0, while a stored 12 becomes
                        ' 12. QuestionSetLineID, QuestionID, AnswerType and AnswerReferenceID
                        ' below are assigned directly instead, so they get no such zero default.
                        typReturn.ID = Val(.Item("ID").ToString)
                        typReturn.QAAnswerID = Val(.Item("QAAnswerID").ToString)
                        typReturn.QuestionSetLineID = .Item("QuestionSetLineID")
                        typReturn.QuestionSetLineNo = Val(.Item("QuestionSetLineNo").ToString)
                        typReturn.SpawnedFromQuestionID = Val(.Item("SpawnedFromQuestionID").ToString)
                        typReturn.QuestionID = .Item("QuestionID")
                        typReturn.Question = .Item("Question").ToString
                        typReturn.AnswerType = .Item("AnswerType")
                        typReturn.AnswerText = .Item("AnswerText").ToString
                        typReturn.AnswerNumber = Val(.Item("AnswerNumber").ToString)
                        typReturn.DisplayOrder = Val(.Item("DisplayOrder").ToString)
                        typReturn.EnteredByID = Val(.Item("EnteredByID").ToString)
                        ' Dates are copied only when present; a NULL leaves the entity's own
                        ' default value in place.
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            typReturn.EnteredDate = .Item("EnteredDate")
                        End If
                        typReturn.LastUpdatedByID = Val(.Item("LastUpdatedByID").ToString)
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typReturn.LastUpdated = .Item("LastUpdated")
                        End If
                        typReturn.AnswerReferenceID = .Item("AnswerReferenceID")
                        ' IsChanged is read only when the result set carries that column. The
                        ' SELECT built by GetSQL_TMS_QAAnswerLine does not list it, so rows read
                        ' through this class never set _IsChanged.
                        If dtsDataset.Tables(0).Columns.Contains("IsChanged") Then
                            typReturn._IsChanged = Val(.Item("IsChanged").ToString)
                        End If
                    End With
            End Select


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Writes every column of the row whose ID matches the entity. LastUpdated is taken from
    ''' dtUpdated, not from the entity's own LastUpdated value.
    ''' </summary>
    Public Shared Function UpdateTMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As LANTAVIA.Entities.cls_TMS_QAAnswerLine, ByVal dtUpdated As Date?, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim blnReturn As Boolean = False
        Try


            Dim strSQL As String = ""


            ' When the builder rejects an empty Question it returns an empty string, and after an
            ' exception it returns an EXEC LogCriticalError statement. Either result is still
            ' passed to ExecSQL.
            strSQL = GetSQL_Update_TMS_QAAnswerLine(typTMS_QAAnswerLine, dtUpdated, typConnection)

            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If blnReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function


    ''' <summary>
    ''' Inserts the entity as a new row and, on success, writes the new key back into the same
    ''' object, so the caller's reference then carries its ID.
    ''' </summary>
    Public Shared Function InsertTMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As LANTAVIA.Entities.cls_TMS_QAAnswerLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal eUpdateType As LANTAVIA.Enums.eUserUpdateType = LANTAVIA.Enums.eUserUpdateType.None) As Boolean

        Dim blnReturn As Boolean = False
        Try

            Dim strSQL As String = ""


            strSQL = GetSQL_Insert_TMS_QAAnswerLine(typTMS_QAAnswerLine, typConnection)
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If blnReturn = True Then
                ' The key is copied from dbcConnector.Identity only after ExecSQL reports success;
                ' on failure ID keeps whatever value it had.
                typTMS_QAAnswerLine.ID = typConnection.dbcConnector.Identity
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' sSearchClause is placed after a WHERE that this method adds itself. Passing "[QAAnswerID] =
    ''' 5" therefore deletes every line of that answer. This differs from GetSQL_TMS_QAAnswerLine,
    ''' where the caller writes the WHERE keyword.
    ''' </summary>
    Public Shared Function DeleteTMS_QAAnswerLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim blnReturn As Boolean = False
        Try


            Dim strSQL As String = ""


            strSQL = " DELETE [TMS_QAAnswerLine] "
            strSQL = strSQL & " WHERE " & sSearchClause

            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If blnReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnReturn

    End Function


    ''' <summary>
    ''' Builds an INSERT whose column list and value list must stay in the same order. ID is left
    ''' out, so the database supplies it, and Question must not be empty.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As LANTAVIA.Entities.cls_TMS_QAAnswerLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strReturn As String = ""
        Try

            With typTMS_QAAnswerLine

                ' An empty Question is reported and ends the build with an empty string, so no
                ' INSERT text is produced.
                If .Question = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Question] cannot be empty.", MsgBoxStyle.Critical)
                    Return strReturn
                End If

                strReturn = " INSERT INTO [TMS_QAAnswerLine] "
                strReturn = strReturn & " ( "

                strReturn = strReturn & "  [QAAnswerID] "
                strReturn = strReturn & ", [QuestionSetLineID] "
                strReturn = strReturn & ", [QuestionSetLineNo] "
                strReturn = strReturn & ", [SpawnedFromQuestionID] "
                strReturn = strReturn & ", [QuestionID] "
                strReturn = strReturn & ", [Question] "
                strReturn = strReturn & ", [AnswerType] "
                strReturn = strReturn & ", [AnswerText] "
                strReturn = strReturn & ", [AnswerNumber] "
                strReturn = strReturn & ", [DisplayOrder] "
                strReturn = strReturn & ", [EnteredByID] "
                strReturn = strReturn & ", [EnteredDate] "
                strReturn = strReturn & ", [LastUpdatedByID] "
                strReturn = strReturn & ", [LastUpdated] "
                strReturn = strReturn & ", [AnswerReferenceID] "
                strReturn = strReturn & " ) "
                strReturn = strReturn & " VALUES "
                strReturn = strReturn & " ( "
                ' Numeric fields are concatenated as plain literals, while text goes through
                ' Str2SQL and dates through Date2SQL for SQL formatting.
                strReturn = strReturn & "  " & .QAAnswerID
                strReturn = strReturn & ", " & .QuestionSetLineID
                strReturn = strReturn & ", " & .QuestionSetLineNo
                strReturn = strReturn & ", " & .SpawnedFromQuestionID
                strReturn = strReturn & ", " & .QuestionID
                strReturn = strReturn & ", " & typConnection.dbcConnector.Str2SQL(.Question)
                strReturn = strReturn & ", " & .AnswerType
                strReturn = strReturn & ", " & typConnection.dbcConnector.Str2SQL(.AnswerText)
                ' The invariant culture keeps the decimal point a period. 2.5 stays "2.5" rather
                ' than "2,5", which would be read as two separate values and break the column
                ' count.
                strReturn = strReturn & ", " & .AnswerNumber.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", " & .DisplayOrder
                strReturn = strReturn & ", " & .EnteredByID
                strReturn = strReturn & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strReturn = strReturn & ", " & .LastUpdatedByID
                strReturn = strReturn & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strReturn = strReturn & ", " & .AnswerReferenceID
                strReturn = strReturn & " ) "
            End With


        Catch excError As Exception
            ' On failure the builder returns a call to LogCriticalError naming this method, so a
            ' caller that executes the result runs that call instead of an INSERT.
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function


    ''' <summary>
    ''' Builds an UPDATE that overwrites every column except ID. It applies the same empty-Question
    ''' rule and the same literal formatting as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As LANTAVIA.Entities.cls_TMS_QAAnswerLine, ByVal dtUpdated As Date, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strReturn As String = ""
        Try
            With typTMS_QAAnswerLine

                If .Question = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Question] cannot be empty.", MsgBoxStyle.Critical)
                    Return strReturn
                End If
                strReturn = " UPDATE [TMS_QAAnswerLine] "
                strReturn = strReturn & " SET "
                strReturn = strReturn & "  [QAAnswerID] = " & .QAAnswerID
                strReturn = strReturn & ", [QuestionSetLineID] = " & .QuestionSetLineID
                strReturn = strReturn & ", [QuestionSetLineNo] = " & .QuestionSetLineNo
                strReturn = strReturn & ", [SpawnedFromQuestionID] = " & .SpawnedFromQuestionID
                strReturn = strReturn & ", [QuestionID] = " & .QuestionID
                strReturn = strReturn & ", [Question] = " & typConnection.dbcConnector.Str2SQL(.Question)
                strReturn = strReturn & ", [AnswerType] = " & .AnswerType
                strReturn = strReturn & ", [AnswerText] = " & typConnection.dbcConnector.Str2SQL(.AnswerText)
                strReturn = strReturn & ", [AnswerNumber] = " & .AnswerNumber.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", [DisplayOrder] = " & .DisplayOrder
                strReturn = strReturn & ", [EnteredByID] = " & .EnteredByID
                strReturn = strReturn & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strReturn = strReturn & ", [LastUpdatedByID] = " & .LastUpdatedByID
                ' LastUpdated is written from the dtUpdated argument, so a caller can stamp the
                ' change time without editing the entity first.
                strReturn = strReturn & ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(dtUpdated)
                strReturn = strReturn & ", [AnswerReferenceID] = " & .AnswerReferenceID
                ' The WHERE uses only the entity's ID, so the statement changes at most the one
                ' row holding that key.
                strReturn = strReturn & " WHERE "
                strReturn = strReturn & " [ID] "
                strReturn = strReturn & " = "
                strReturn = strReturn & .ID
            End With


        Catch excError As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function


    ''' <summary>
    ''' Returns the text of a delete by ID without running it. DeleteTMS_QAAnswerLine is the form
    ''' that takes a free condition and executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_QAAnswerLine(ByVal typTMS_QAAnswerLine As LANTAVIA.Entities.cls_TMS_QAAnswerLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim strReturn As String = ""
        Try

            strReturn = " DELETE [TMS_QAAnswerLine] "
            strReturn = strReturn & " WHERE "
            strReturn = strReturn & " [ID] = " & typTMS_QAAnswerLine.ID

        Catch excError As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function
    ''' <summary>
    ''' sCondition is appended straight after the FROM with nothing added, so it must bring its own
    ''' WHERE or ORDER BY keyword. An empty condition selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_TMS_QAAnswerLine(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strReturn As String = ""
        Try

            strReturn = " SELECT "

            strReturn = strReturn & "  [ID] "
            strReturn = strReturn & ", [QAAnswerID] "
            strReturn = strReturn & ", [QuestionSetLineID] "
            strReturn = strReturn & ", [QuestionSetLineNo] "
            strReturn = strReturn & ", [SpawnedFromQuestionID] "
            strReturn = strReturn & ", [QuestionID] "
            strReturn = strReturn & ", [Question] "
            strReturn = strReturn & ", [AnswerType] "
            strReturn = strReturn & ", [AnswerText] "
            strReturn = strReturn & ", [AnswerNumber] "
            strReturn = strReturn & ", [DisplayOrder] "
            strReturn = strReturn & ", [EnteredByID] "
            strReturn = strReturn & ", [EnteredDate] "
            strReturn = strReturn & ", [LastUpdatedByID] "
            strReturn = strReturn & ", [LastUpdated] "
            strReturn = strReturn & ", [AnswerReferenceID] "
            strReturn = strReturn & " FROM [TMS_QAAnswerLine] "
            ' For example, " WHERE [ID] = 7" gives "... FROM [TMS_QAAnswerLine]  WHERE [ID] = 7".
            strReturn = strReturn & sCondition

        Catch excError As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. An ID of 42 becomes "
    ''' WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetTMS_QAAnswerLine(ByVal lTMS_QAAnswerLineID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_QAAnswerLine

        Dim typReturn As New LANTAVIA.Entities.cls_TMS_QAAnswerLine
        Try

            typReturn = GetTMS_QAAnswerLine(" WHERE [ID] = " & lTMS_QAAnswerLineID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Maps only the first row the condition returns, because Populate_TMS_QAAnswerLine is called
    ''' with its default row index. If no row matches, an empty entity comes back.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswerLine(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_TMS_QAAnswerLine

        Dim typReturn As New LANTAVIA.Entities.cls_TMS_QAAnswerLine
        Try


            Dim strSQL As String = ""


            strSQL = GetSQL_TMS_QAAnswerLine(typConnection, sSearchClause)
            ' The DataSet from GetDataSet goes straight into the mapper, which performs the
            ' emptiness check itself.
            typReturn = Populate_TMS_QAAnswerLine(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ''' <summary>
    ''' Returns one entity per row in the order the query yields them. A condition with ORDER BY
    ''' therefore controls the list order.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswerLines(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of LANTAVIA.Entities.cls_TMS_QAAnswerLine)

        Dim typReturn = New List(Of LANTAVIA.Entities.cls_TMS_QAAnswerLine)

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_QAAnswerLine(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim i As Integer

            ' With no rows, Count - 1 is -1 and the loop body never runs, so an empty list is
            ' returned. If an exception occurs midway, the rows already added are kept.
            For i = 0 To dtsDataset.Tables(0).Rows.Count - 1

                ' Passing the same DataSet with index i lets the mapper read each row in turn. It
                ' repeats the emptiness check for every row.
                typReturn.Add(Populate_TMS_QAAnswerLine(dtsDataset, typConnection, i))
            Next

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function
End Class
