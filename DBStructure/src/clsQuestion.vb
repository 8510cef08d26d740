' Maps rows of the TMS_Question table to cls_TMS_Question objects and builds the SQL text used to
' read, insert and update them, running it through the connector carried by IConnectionVars. Reads
' go from GetTMS_Question by ID, to the string overload, to GetSQL_TMS_Question for the SELECT,
' then GetDataSet, then Populate_TMS_Question. Writes go from InsertTMS_Question or
' UpdateTMS_Question to the matching GetSQL builder and then ExecSQL. IsExist_TMS_Question checks
' that a Code is unique, and GetDetails serves the dropdown lookup through the handler's
' DatabaseObject. Errors are passed to Err_Handler rather than rethrown, so callers get fallback
' values instead of exceptions.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary
Imports CentralHandlerLibrary

' If you want to implement dropdowns in the screen, this class must implement iGetDetails
' - Add to Class:     Implements iGetDetails
' - Add to Module:    Function GetDetails() (At the bottom of this template).
' - Change variables to match the meaningful values in your system.
' - You MUST Rename each instance of the Question value to match what is the primary value your class will be selected by
' - Ensure the SQL to get the details is OPTIMIZED and causes ZERO locking!
' - When typing into a dropdown, each character typed will do a search on the value typed in so far.
' - NOTE that you typically need to think through the WHERE clause.
' - TEST performance by typing a value in and checking the SQL statement in the Error Log.

Public Class clsQuestion
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row lRow, the first row by default, into a new entity. An empty dataset returns that
    ''' new entity without any error report, so callers cannot tell "not found" apart from a real
    ''' row except by checking its fields. Only the connector's error state is reported.
    ''' </summary>
    Public Shared Function Populate_TMS_Question(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Question

        Dim typEntity As New cls_TMS_Question
        Dim dtrRow As DataRow
        Dim eResult As TrueFalseErrorType
        Try
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eResult <> TrueFalseErrorType.Error_Encountered Then
                If eResult = TrueFalseErrorType.False Then
                    ' If lRow is past the last row, this throws before any field is set, and the
                    ' Catch returns the new entity.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    ' The numeric columns (ID, the two user IDs, Active, AnswerRequiredFlag) are
                    ' assigned with no DBNull check, so a NULL in any of them throws and leaves
                    ' only the fields before it filled. Text columns go through ToString, which
                    ' turns NULL into an empty string.
                    typEntity.ID = dtrRow.Item("ID")
                    typEntity.Code = dtrRow.Item("Code").ToString
                    typEntity.Question = dtrRow.Item("Question").ToString
                    typEntity.ExpectedAnswer = dtrRow.Item("ExpectedAnswer").ToString
                    typEntity.EnteredByID = dtrRow.Item("EnteredByID")
                    ' The date fields are only set when not NULL, so a NULL date leaves the
                    ' entity's own default in place.
                    If Not IsDBNull(dtrRow.Item("EnteredDate")) Then
                        typEntity.EnteredDate = dtrRow.Item("EnteredDate")
                    End If
                    typEntity.LastUpdatedByID = dtrRow.Item("LastUpdatedByID")
                    If Not IsDBNull(dtrRow.Item("LastUpdated")) Then
                        typEntity.LastUpdated = dtrRow.Item("LastUpdated")
                    End If
                    typEntity.Active = dtrRow.Item("Active")
                    typEntity.AnswerRequiredFlag = dtrRow.Item("AnswerRequiredFlag")
                    typEntity.IncorrectPrompt = dtrRow.Item("IncorrectPrompt").ToString
                    dtrRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' An Error occurred
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_TMS_Question = typEntity
    End Function

    ''' <summary>
    ''' Returns ExecSQL's Boolean result. If it is False, the connector's stored exception is
    ''' reported. If the builder hit an exception, sSQL holds the LogCriticalError statement, and
    ''' that statement is what gets executed here.
    ''' </summary>
    Public Shared Function UpdateTMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                    ByVal typConnection As IConnectionVars) As Boolean
        UpdateTMS_Question = False
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_Update_TMS_Question(typTMS_Question, typConnection)
            UpdateTMS_Question = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateTMS_Question = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' An Error occurred 
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same flow as UpdateTMS_Question. The ID is not sent, so the database supplies
    ''' it, and this method does not read it back into the entity.
    ''' </summary>
    Public Shared Function InsertTMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                    ByVal typConnection As IConnectionVars) As Boolean
        InsertTMS_Question = False
        Dim sSQL As String = ""
        Try
            sSQL = GetSQL_Insert_TMS_Question(typTMS_Question, typConnection)
            InsertTMS_Question = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertTMS_Question = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' An Error occurred 
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Text fields pass through Str2SQL before being placed in the statement. The numeric fields
    ''' are concatenated directly through VB's string conversion.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                    ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_TMS_Question = ""
        Try
            With typTMS_Question
                GetSQL_Insert_TMS_Question = " INSERT INTO [TMS_Question] "
                GetSQL_Insert_TMS_Question &= " ( "
                GetSQL_Insert_TMS_Question &= "  [Code] "
                GetSQL_Insert_TMS_Question &= ", [Question] "
                GetSQL_Insert_TMS_Question &= ", [ExpectedAnswer] "
                GetSQL_Insert_TMS_Question &= ", [EnteredByID] "
                GetSQL_Insert_TMS_Question &= ", [EnteredDate] "
                GetSQL_Insert_TMS_Question &= ", [LastUpdatedByID] "
                GetSQL_Insert_TMS_Question &= ", [LastUpdated] "
                GetSQL_Insert_TMS_Question &= ", [Active] "
                GetSQL_Insert_TMS_Question &= ", [AnswerRequiredFlag] "
                GetSQL_Insert_TMS_Question &= ", [IncorrectPrompt] "
                GetSQL_Insert_TMS_Question &= " ) "
                GetSQL_Insert_TMS_Question &= " VALUES "
                GetSQL_Insert_TMS_Question &= " ( "
                GetSQL_Insert_TMS_Question &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_TMS_Question &= ", " & typConnection.dbcConnector.Str2SQL(.Question)
                GetSQL_Insert_TMS_Question &= ", " & typConnection.dbcConnector.Str2SQL(.ExpectedAnswer)
                GetSQL_Insert_TMS_Question &= ", " & .EnteredByID
                ' Both audit dates come from the server's GetDate() on insert, so EnteredDate and
                ' LastUpdated on the entity are ignored here.
                GetSQL_Insert_TMS_Question &= ", " & "GetDate()" ' Meant to be Automatically Populated
                GetSQL_Insert_TMS_Question &= ", " & .LastUpdatedByID
                GetSQL_Insert_TMS_Question &= ", " & "getdate() " ' Meant to be Automatically Populated
                GetSQL_Insert_TMS_Question &= ", " & .Active
                GetSQL_Insert_TMS_Question &= ", " & .AnswerRequiredFlag
                GetSQL_Insert_TMS_Question &= ", " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
                GetSQL_Insert_TMS_Question &= " ) "
            End With
        Catch ex As Exception
            ' On failure, the caller receives a statement that runs LogCriticalError with this
            ' method's name instead of an empty string, so the execute path still runs something
            ' that records the failure.
            GetSQL_Insert_TMS_Question = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The SET list leaves out EnteredByID and EnteredDate, so updates keep the original creation
    ''' audit. Only LastUpdated is reset to the server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Question(ByVal typTMS_Question As cls_TMS_Question,
                    ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_TMS_Question = ""
        Try
            With typTMS_Question
                GetSQL_Update_TMS_Question = " UPDATE [TMS_Question] "
                GetSQL_Update_TMS_Question &= " SET "
                GetSQL_Update_TMS_Question &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_TMS_Question &= ", [Question] = " & typConnection.dbcConnector.Str2SQL(.Question)
                GetSQL_Update_TMS_Question &= ", [ExpectedAnswer] = " & typConnection.dbcConnector.Str2SQL(.ExpectedAnswer)
                GetSQL_Update_TMS_Question &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                GetSQL_Update_TMS_Question &= ", [LastUpdated] = " & "getdate() " ' Meant to be Automatically Populated
                GetSQL_Update_TMS_Question &= ", [Active] = " & .Active
                GetSQL_Update_TMS_Question &= ", [AnswerRequiredFlag] = " & .AnswerRequiredFlag
                GetSQL_Update_TMS_Question &= ", [IncorrectPrompt] = " & typConnection.dbcConnector.Str2SQL(.IncorrectPrompt)
                GetSQL_Update_TMS_Question &= " WHERE "
                GetSQL_Update_TMS_Question &= " [ID] "
                GetSQL_Update_TMS_Question &= " = "
                ' The row is targeted only by ID. For example, ID 42 ends the statement with "
                ' WHERE  [ID]  = 42", and an ID that matches no row updates nothing.
                GetSQL_Update_TMS_Question &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_Question = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the FROM clause, so it must supply its own
    ''' leading space and keyword, for example " WHERE [ID] = 5". An empty condition selects every
    ''' row. Populate_TMS_Question reads these columns by name, so the two lists must stay in step.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Question(ByVal sCondition As String, ByVal typConnection As IConnectionVars) As String
        GetSQL_TMS_Question = ""
        Try
            GetSQL_TMS_Question = " SELECT "
            GetSQL_TMS_Question &= "  [ID] "
            GetSQL_TMS_Question &= ", [Code] "
            GetSQL_TMS_Question &= ", [Question] "
            GetSQL_TMS_Question &= ", [ExpectedAnswer] "
            GetSQL_TMS_Question &= ", [EnteredByID] "
            GetSQL_TMS_Question &= ", [EnteredDate] "
            GetSQL_TMS_Question &= ", [LastUpdatedByID] "
            GetSQL_TMS_Question &= ", [LastUpdated] "
            GetSQL_TMS_Question &= ", [Active] "
            GetSQL_TMS_Question &= ", [AnswerRequiredFlag] "
            GetSQL_TMS_Question &= ", [IncorrectPrompt] "
            GetSQL_TMS_Question &= " FROM [TMS_Question] "
            GetSQL_TMS_Question &= sCondition
        Catch ex As Exception
            GetSQL_TMS_Question = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Overload resolution on the Long argument picks this version. For example, ID 7 becomes "
    ''' WHERE [ID] = 7" and is passed to the String overload.
    ''' </summary>
    Public Shared Function GetTMS_Question(ByVal lTMS_QuestionID As Long,
                        typConnection As IConnectionVars) As cls_TMS_Question
        GetTMS_Question = New cls_TMS_Question
        Try
            GetTMS_Question = GetTMS_Question(" WHERE [ID] = " & lTMS_QuestionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Populate_TMS_Question is called without lRow, so only the first returned row is used. Any
    ''' extra matches are ignored, and no match yields a newly constructed entity.
    ''' </summary>
    Public Shared Function GetTMS_Question(ByVal sSearchClause As String,
                        typConnection As IConnectionVars) As cls_TMS_Question
        GetTMS_Question = New cls_TMS_Question
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_Question(sSearchClause, typConnection)
            GetTMS_Question = Populate_TMS_Question(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True when some row other than lExceptID already uses sCode. When editing, pass the
    ''' record's own ID so that it does not count against itself.
    ''' </summary>
    Public Shared Function IsExist_TMS_Question(
                    ByVal sCode As String,
                    ByVal lExceptID As Long,
                    typConnection As IConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            ' TOP 1 is enough here because only the presence of a row matters, not how many there
            ' are.
            sSQL = "SELECT TOP 1 ID FROM TMS_Question WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL &= " AND ID <> " & lExceptID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                ' This case reports the error but does not return, so control reaches the final
                ' Return True.
                Case TrueFalseErrorType.Error_Encountered
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an error or an exception, so a failed check is treated as "code exists",
        ' which blocks the caller instead of allowing a duplicate.
        Return True
    End Function

    ''' <summary>
    ''' Looks up a single question, either by ID or by an exact Code among active rows. On success
    ''' it writes ID, Code and Question text back through the ByRef parameters and returns True. It
    ''' returns False when there is no match, more than one match, an unsupported search field, or
    ''' an error. It uses chlHandler.DatabaseObject because this interface receives no
    ''' IConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String,
            ByRef sDescription As String, ByVal sSearch1 As String,
            ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
            ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean _
            Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' TOP 2 rather than TOP 1 lets the code tell a unique match from an ambiguous one
            ' without fetching every match.
            sSQL &= " SELECT TOP 2"
            sSQL &= "  [TMS_Question].[ID] "
            sSQL &= ", [TMS_Question].[Code] "
            sSQL &= ", [TMS_Question].[Question] "
            sSQL &= " FROM [TMS_Question] "
            ' An ID search has no Active filter, so an inactive question can still be shown by ID.
            ' A Code search only returns active rows.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [TMS_Question].[ID] = " & lID
            Else
                sSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code     'Code is the primary value (change to match your system)
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    ' Any search field other than Code returns before a query is run, leaving the
                    ' ByRef values unchanged.
                    Case Else
                        Return False
                End Select
                sSQL &= " AND Active = " & YesNoType.Yes
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error_Encountered
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the typed code matches more than one active question, so
                    ' nothing is chosen and the ByRef values are left unchanged.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                        sDescription = dtsDataset.Tables(0).Rows(0).Item("Question").ToString
                        ' ID is written last from the row's object value, so the three outputs are
                        ' only written together when exactly one row is found.
                        lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If

            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception, because every Select Case branch above returns.
        Return False
    End Function
End Class
