' Maps rows of the SupportTask table to and from cls_SupportTask entities and writes them back to
' the database. Reads go from GetSupportTask to GetSQL_SupportTask for the SELECT, then to a
' dataset, then to the Populate_SupportTask overloads, which fill one entity from one row. Writes
' build statement text with the GetSQL_* builders and run it through ExecTransaction. The
' transaction is either one the method opens, commits and rolls back itself or, when bWithinTxn is
' True, one the caller already holds. SaveTask wraps many inserts and updates in one transaction.
' The SELECT reads FollowUpDate and CompletionDate_Estimation a second time as Old* columns, so
' UpdateSupportTask can tell whether either date changed since loading.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums


''' <summary>
''' All members are Shared and the class holds no state; each call receives its IConnectionVars for
''' both database access and error reporting.
''' </summary>
Public Class clsSupportTask

    ''' <summary>
    ''' Fills an entity from row lRow of the first table. DatasetIsEmpty has three outcomes: Error
    ''' reports the connector's stored exception, False (data present) hands the row to the DataRow
    ''' overload, and True leaves the new, unfilled entity. Callers therefore get an object back in
    ''' every case and must recognise an empty result by its field values.
    ''' </summary>
    Public Shared Function Populate_SupportTask(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As LANTAVIA.Entities.cls_SupportTask
        Dim typResults As New LANTAVIA.Entities.cls_SupportTask

        Try
            Dim eIsEmpty As TrueFalseErrorType

            eIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If eIsEmpty = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf eIsEmpty = TrueFalseErrorType.False Then
                ' CInt narrows the Long index. A row index beyond the table throws, and the Catch
                ' below reports it, so the unfilled entity is returned again.
                typResults = clsSupportTask.Populate_SupportTask(dtsDataset.Tables(0).Rows(CInt(lRow)), typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResults

    End Function

    ''' <summary>
    ''' Copies each column of one row into the entity; a row of Nothing returns an entity with no
    ''' fields set. ID and number columns are cast directly, so a DBNull in any of them throws, and
    ''' the Catch reports it while keeping the fields already set. Date columns are guarded with
    ''' IsDBNull and keep the entity's default when null.
    ''' </summary>
    Public Shared Function Populate_SupportTask(ByVal row As DataRow, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SupportTask
        Dim typResults As New LANTAVIA.Entities.cls_SupportTask

        Try
            If Not row Is Nothing Then
                With row
                    typResults.ID = CType(.Item("ID"), Long)
                    typResults.SupportNotesID = CType(.Item("SupportNotesID"), Long)
                    typResults.CodeID = CType(.Item("CodeID"), Long)
                    typResults.ProgressionID = CType(.Item("ProgressionID"), Long)
                    typResults.StatusID = CType(.Item("StatusID"), Long)
                    typResults.AssignedTo = CType(.Item("AssignedTo"), Long)
                    typResults.EnteredBy = CType(.Item("EnteredBy"), Long)
                    typResults.UpdatedBy = CType(.Item("UpdatedBy"), Long)
                    If Not IsDBNull(.Item("FollowUpDate")) Then typResults.FollowUpDate = CType(.Item("FollowUpDate"), Date)
                    If Not IsDBNull(.Item("CompletionDate")) Then typResults.CompletionDate = CType(.Item("CompletionDate"), Date)
                    If Not IsDBNull(.Item("CompletionDate_Estimation")) Then typResults.CompletionDate_Estimation = CType(.Item("CompletionDate_Estimation"), Date)
                    ' ToString turns a DBNull Detail into an empty string rather than throwing;
                    ' note that GetSQL_Update_SupportTask refuses an empty Detail.
                    typResults.Detail = .Item("Detail").ToString()
                    If Not IsDBNull(.Item("EnteredDate")) Then typResults.EnteredDate = CType(.Item("EnteredDate"), Date)
                    If Not IsDBNull(.Item("LastUpdated")) Then typResults.LastUpdated = CType(.Item("LastUpdated"), Date)
                    ' Val parses the leading numeric part of the text, so "3" gives 3 and a null,
                    ' which becomes empty text, gives 0.
                    typResults.NumRemindersSent = CLng(Val(.Item("NumRemindersSent").ToString()))
                    If Not IsDBNull(.Item("LastReminderSent")) Then typResults.LastReminderSent = CType(.Item("LastReminderSent"), Date)
                    ' The Old* values come from the aliased columns in GetSQL_SupportTask and keep
                    ' the dates as they were read; UpdateSupportTask compares them with the
                    ' current dates.
                    If Not IsDBNull(.Item("OldFollowUpDate")) Then typResults._OldFollowUpDate = CType(.Item("OldFollowUpDate"), Date)
                    If Not IsDBNull(.Item("OldCompletionDate_Estimation")) Then typResults._OldCompletionDate_Estimation = CType(.Item("OldCompletionDate_Estimation"), Date)

                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResults
    End Function
    ''' <summary>
    ''' Writes an existing task back by ID. When bWithinTxn is False it opens its own transaction
    ''' and commits or rolls it back; when True it only executes the statement and leaves commit or
    ''' rollback to the caller, as SaveTask does. It returns True only when the statement ran and,
    ''' for its own transaction, the commit succeeded.
    ''' </summary>
    Public Shared Function UpdateSupportTask(ByVal typSupportTask As LANTAVIA.Entities.cls_SupportTask, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResults As Boolean = False

        Try

            'Will store the sql statement that will insert or update record.
            Dim sSQL As String = ""

            'get update sql statement
            If typSupportTask._OldFollowUpDate <> typSupportTask.FollowUpDate _
                OrElse typSupportTask._OldCompletionDate_Estimation <> typSupportTask.CompletionDate_Estimation Then
                'If the Follow up date is changed, number of reminder sent is reset to Zero and date of last reminder is reset to blank
                typSupportTask.NumRemindersSent = 0
                ' MinValue stands for no reminder sent. The entity passed in is modified, so the
                ' caller's object shows the reset as well.
                typSupportTask.LastReminderSent = DateTime.MinValue
            End If
            ' The reset must come before this call because the statement text is built from the
            ' entity's values at this moment.
            sSQL = clsSupportTask.GetSQL_Update_SupportTask(typSupportTask, typConnection)

            'if not want to save within a transaction then we need to begin a transaction
            If bWithinTxn = False Then
                ' A failed begin leaves bResults False and skips execution; nothing was opened, so
                ' nothing is rolled back.
                If Not typConnection.dbcConnector.BeginTransaction() Then Exit Try
            End If

            'execute query
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            'check result, if not ok, then rollback changes
            If bWithinTxn = False Then
                If bSuccess = True Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                ' Covers both a failed execute and a failed commit, so one rollback and one report
                ' serve either case.
                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

            bResults = bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResults
    End Function

    ''' <summary>
    ''' Adds a new row under the same transaction rules as UpdateSupportTask. ID is not part of the
    ''' INSERT, and nothing here reads a new ID back into the entity.
    ''' </summary>
    Public Shared Function InsertSupportTask(ByVal typSupportTask As LANTAVIA.Entities.cls_SupportTask, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResults As Boolean = False

        Try

            'Will store the sql statement that will insert or update record.
            Dim sSQL As String = ""

            'get insert sql statement
            sSQL = clsSupportTask.GetSQL_Insert_SupportTask(typSupportTask, typConnection)
            'if not want to save within a transaction then we need to begin a transaction
            If bWithinTxn = False _
                    AndAlso typConnection.dbcConnector.BeginTransaction() = False _
                    Then Exit Try


            'execute query
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            'check result, if not ok, then rollback changes
            If bWithinTxn = False Then
                If bSuccess = True Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction()
                End If

                If bSuccess = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If

            bResults = bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResults
    End Function
    ''' <summary>
    ''' Records that one reminder email went out. It increments the counter in the database and
    ''' stamps LastReminderSent with the server's current time via GETDATE. It uses ExecSQL instead
    ''' of the begin, execute, commit sequence of the other writers, and it does not touch any
    ''' entity in memory, so a loaded cls_SupportTask keeps its old count until it is read again.
    ''' </summary>
    Public Shared Function UpdateSupportTask_ReminderEmailSent(ByVal lSupportTaskID As Long, ByVal typConnection As IConnectionVars) As Boolean
        Dim bResults As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = "UPDATE [SupportTask] " & vbCrLf
            sSQL &= "SET NumRemindersSent = NumRemindersSent + 1" & vbCrLf
            sSQL &= ", LastReminderSent = GETDATE() " & vbCrLf
            sSQL &= " WHERE ID = " & lSupportTaskID.ToString() & vbCrLf

            bResults = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResults
    End Function

    ''' <summary>
    ''' Builds the INSERT text by concatenation. Numbers are appended as they are, while dates pass
    ''' through Date2SQL and Detail through Str2SQL to become SQL literals. LastUpdated is set by
    ''' the server with getdate(), but EnteredDate comes from the entity. The column list and the
    ''' VALUES list must stay in the same order, so a new column has to be added in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SupportTask(ByVal typSupportTask As LANTAVIA.Entities.cls_SupportTask, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typSupportTask
                sSQL = " INSERT INTO [SupportTask] "
                sSQL &= " ( "
                sSQL &= "  [SupportNotesID] "
                sSQL &= ", [CodeID] "
                sSQL &= ", [ProgressionID] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [AssignedTo] "
                sSQL &= ", [EnteredBy] "
                sSQL &= ", [UpdatedBy] "
                sSQL &= ", [FollowUpDate] "
                sSQL &= ", [CompletionDate] "
                sSQL &= ", [CompletionDate_Estimation] "
                sSQL &= ", [Detail] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [NumRemindersSent] "
                sSQL &= ", [LastReminderSent] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SupportNotesID
                sSQL &= ", " & .CodeID
                sSQL &= ", " & .ProgressionID
                sSQL &= ", " & .StatusID
                sSQL &= ", " & .AssignedTo
                sSQL &= ", " & .EnteredBy
                sSQL &= ", " & .UpdatedBy
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CompletionDate_Estimation)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Detail)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", getdate() "
                sSQL &= ", " & .NumRemindersSent
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastReminderSent)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with the method name, so the
            ' caller executes that call rather than a half-built statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE text keyed on ID, formatting values as the insert builder does and again
    ''' stamping LastUpdated with getdate(). An empty Detail is reported and returns an empty
    ''' string; the insert builder has no such check.
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportTask(ByVal typSupportTask As LANTAVIA.Entities.cls_SupportTask, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typSupportTask
                If .Detail = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Detail] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [SupportTask] "
                sSQL &= " SET "
                sSQL &= "  [SupportNotesID] = " & .SupportNotesID
                sSQL &= ", [CodeID] = " & .CodeID
                sSQL &= ", [ProgressionID] = " & .ProgressionID
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [AssignedTo] = " & .AssignedTo
                sSQL &= ", [EnteredBy] = " & .EnteredBy
                sSQL &= ", [UpdatedBy] = " & .UpdatedBy
                sSQL &= ", [FollowUpDate] = " & typConnection.dbcConnector.Date2SQL(.FollowUpDate)
                sSQL &= ", [CompletionDate] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate)
                sSQL &= ", [CompletionDate_Estimation] = " & typConnection.dbcConnector.Date2SQL(.CompletionDate_Estimation)
                sSQL &= ", [Detail] = " & typConnection.dbcConnector.Str2SQL(.Detail)
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [NumRemindersSent] = " & .NumRemindersSent
                sSQL &= ", [LastReminderSent] = " & typConnection.dbcConnector.Date2SQL(.LastReminderSent)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' ID is appended without formatting; for ID 42 the text ends with " WHERE  [ID]  =
                ' 42".
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the DELETE text for the caller to execute; the entity's ID is the only value it
    ''' uses.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportTask(ByVal typSupportTask As LANTAVIA.Entities.cls_SupportTask, ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [SupportTask] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typSupportTask.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the SELECT used by GetSupportTask. sCondition is appended straight after the FROM
    ''' clause and must carry its own keyword and leading space, e.g. " WHERE [ID] = 5"; an empty
    ''' condition selects every row. The two aliased columns repeat FollowUpDate and
    ''' CompletionDate_Estimation so Populate_SupportTask can keep the loaded values for change
    ''' detection.
    ''' </summary>
    Public Shared Function GetSQL_SupportTask(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SupportNotesID] "
            sSQL &= ", [CodeID] "
            sSQL &= ", [ProgressionID] "
            sSQL &= ", [StatusID] "
            sSQL &= ", [AssignedTo] "
            sSQL &= ", [EnteredBy] "
            sSQL &= ", [UpdatedBy] "
            sSQL &= ", [FollowUpDate] "
            sSQL &= ", [CompletionDate] "
            sSQL &= ", [CompletionDate_Estimation] "
            sSQL &= ", [Detail] "
            sSQL &= ", [EnteredDate] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [NumRemindersSent] "
            sSQL &= ", [LastReminderSent] "
            sSQL &= ", [FollowUpDate] AS OldFollowUpDate "
            sSQL &= ", [CompletionDate_Estimation] AS OldCompletionDate_Estimation "
            sSQL &= " FROM [SupportTask] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Loads one task by ID; an ID of 5 becomes the clause " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSupportTask(ByVal lSupportTaskID As Long, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SupportTask
        Dim typResults As New LANTAVIA.Entities.cls_SupportTask

        Try
            typResults = clsSupportTask.GetSupportTask(" WHERE [ID] = " & lSupportTaskID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResults
    End Function

    ''' <summary>
    ''' Runs the SELECT and maps only row 0, the default lRow of Populate_SupportTask. Further
    ''' matching rows are ignored, and no match returns the unfilled entity.
    ''' </summary>
    Public Shared Function GetSupportTask(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SupportTask
        Dim typResults As New LANTAVIA.Entities.cls_SupportTask

        Try
            Dim ssql As String = ""

            ssql = clsSupportTask.GetSQL_SupportTask(typConnection, sSearchClause)

            typResults = clsSupportTask.Populate_SupportTask(typConnection.dbcConnector.GetDataSet(ssql), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResults
    End Function

    ''' <summary>
    ''' Saves a set of tasks in one transaction. Dictionary keys decide the operation: keys above 0
    ''' are updated and keys of 0 or below are inserted. When lstTasksToUpdate is given, only tasks
    ''' whose entity ID is in the list are updated; the list is checked against the entity's ID, not
    ''' the key, and inserts always run. The first failure stops the loop, and under its own
    ''' transaction the whole batch is rolled back. With bWithinTxn True the caller must commit or
    ''' roll back. An empty dictionary returns True without touching the database.
    ''' </summary>
    Public Shared Function SaveTask(ByVal typSupportTasks As Dictionary(Of Long, LANTAVIA.Entities.cls_SupportTask), ByVal typConnection As IConnectionVars, Optional ByVal lstTasksToUpdate As List(Of Long) = Nothing,
                                                Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bResults As Boolean = False
        ' Tracks whether this call owns an open transaction, so the Catch rolls back only what it
        ' began and never the caller's transaction.
        Dim bIsTxnLocal As Boolean = False
        Dim bSuccess As Boolean
        Try
            bSuccess = True
            If typSupportTasks.Count > 0 Then
                If bWithinTxn = False Then
                    bIsTxnLocal = typConnection.dbcConnector.BeginTransaction()
                    bSuccess = bIsTxnLocal
                    If bSuccess = False Then Exit Try
                End If
                For Each iCurrentSupportTaskID As Long In typSupportTasks.Keys
                    If lstTasksToUpdate Is Nothing OrElse iCurrentSupportTaskID <= 0 OrElse lstTasksToUpdate.Contains(typSupportTasks(iCurrentSupportTaskID).ID) Then
                        'If lstTasksToUpdate Is Nothing , we are updating all tasks
                        'If iCurrentSupportTaskID <= 0 then it is support templates and do not need to check
                        'If lstTasksToUpdate contains the current task, we are going to update it.
                        If iCurrentSupportTaskID > 0 Then
                            ' True is passed so each write joins the transaction opened here or by
                            ' the caller instead of committing on its own.
                            bSuccess = clsSupportTask.UpdateSupportTask(typSupportTasks(iCurrentSupportTaskID), typConnection, True)
                        Else
                            bSuccess = clsSupportTask.InsertSupportTask(typSupportTasks(iCurrentSupportTaskID), typConnection, True)
                        End If
                        If bSuccess = False Then Exit For
                    End If
                Next

                If bWithinTxn = False Then
                    If bSuccess = True Then
                        bSuccess = typConnection.dbcConnector.CommitTransaction()
                    Else
                        typConnection.dbcConnector.RollbackTransaction()
                    End If
                    ' Cleared once the transaction is committed or rolled back, so the Catch
                    ' cannot roll it back a second time.
                    bIsTxnLocal = False
                End If
            End If

            bResults = bSuccess

        Catch ex As Exception
            If bIsTxnLocal = True Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResults
    End Function

End Class
