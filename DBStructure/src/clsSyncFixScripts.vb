' Maps the SyncFixScripts table to entity objects. SELECT, INSERT, UPDATE and DELETE text is built
' by string concatenation. Reads flow from GetSQL_SyncFixScripts through the connector's
' GetDataSet into Populate_SyncFixScriptsList, and the single-record getters take the first entity
' from that list. Writes run inside a BeginTransaction, ExecTransaction, then Commit-or-Rollback
' sequence, and SaveSyncFixScripts first looks the record up by ID to choose between insert and
' update. Exceptions are caught inside each method and passed to the connection's Err_Handler
' instead of propagating.
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports System.Reflection
Imports System.Data.DataView
Imports System.Drawing.Printing

Public Class clsSyncFixScripts

    ''' <summary>
    ''' Returns one entity per row of the first table. The list is empty when the connector reports
    ''' an error or any status other than True_No_Error, and because it is created before the Try
    ''' the result is never Nothing.
    ''' </summary>
    Shared Function Populate_SyncFixScriptsList(dtsDataset As DataSet, typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_SyncFixScripts)

        Dim lstSyncFixScripts As New List(Of LANTAVIA.Entities.cls_SyncFixScripts)
        Try

            Dim typErrorStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case typErrorStatus
                Case LANTAVIA.Enums.TrueFalseErrorType.True_For_Error
                    '--- Error Handling
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case LANTAVIA.Enums.TrueFalseErrorType.True_No_Error

                    ' Only the first table is read, and the column names used below must match
                    ' those selected by GetSQL_SyncFixScripts.
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typSyncFixScripts As New LANTAVIA.Entities.cls_SyncFixScripts

                        ' ID, EnteredByID and LastUserID are assigned without a DBNull check, so a
                        ' null or non-convertible value in any of them jumps to the Catch, and the
                        ' list returned holds only the rows read before it.
                        typSyncFixScripts.ID = drwRow("ID")
                        ' ToString turns a DBNull into an empty string, so Name, SQLStatement and
                        ' Notes need no null check.
                        typSyncFixScripts.Name = drwRow("Name").ToString
                        typSyncFixScripts.SQLStatement = drwRow("SQLStatement").ToString
                        typSyncFixScripts.EnteredByID = drwRow("EnteredByID")

                        ' The three date columns may be null; when one is, its property is not
                        ' assigned and keeps the entity's own default.
                        If Not IsDBNull(drwRow("DateEntered")) Then
                            typSyncFixScripts.DateEntered = drwRow("DateEntered")
                        End If
                        If Not IsDBNull(drwRow("LastUpdated")) Then
                            typSyncFixScripts.LastUpdated = drwRow("LastUpdated")
                        End If
                        typSyncFixScripts.LastUserID = drwRow("LastUserID")
                        If Not IsDBNull(drwRow("LastExecuted")) Then
                            typSyncFixScripts.LastExecuted = drwRow("LastExecuted")
                        End If
                        typSyncFixScripts.Notes = drwRow("Notes").ToString

                        lstSyncFixScripts.Add(typSyncFixScripts)

                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstSyncFixScripts
    End Function

#Region "Insert"

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_SyncFixScripts inside a transaction and commits only if
    ''' execution succeeded. A failed execute or commit rolls back and reports the connector's
    ''' stored error.
    ''' </summary>
    Shared Function UpdateSyncFixScripts(typSyncFixScripts As LANTAVIA.Entities.cls_SyncFixScripts, typConnection As IConnectionVars) As Boolean

        UpdateSyncFixScripts = False
        Try
            '=================================================
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Update_SyncFixScripts(typSyncFixScripts, typConnection)

            ' The function name doubles as the result variable, so a False from ExecTransaction
            ' skips the commit and falls into the rollback branch below.
            UpdateSyncFixScripts = typConnection.dbcConnector.ExecTransaction(sSQL)
            '-------------------------------------------------
            If UpdateSyncFixScripts Then
                UpdateSyncFixScripts = typConnection.dbcConnector.CommitTransaction
            End If
            If UpdateSyncFixScripts = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            '=================================================
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Follows the same transaction sequence as UpdateSyncFixScripts, using the INSERT text from
    ''' GetSQL_Insert_SyncFixScripts.
    ''' </summary>
    Shared Function InsertSyncFixScripts(typSyncFixScripts As LANTAVIA.Entities.cls_SyncFixScripts, typConnection As IConnectionVars) As Boolean

        InsertSyncFixScripts = False
        Try
            '=================================================
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_SyncFixScripts(typSyncFixScripts, typConnection)

            InsertSyncFixScripts = typConnection.dbcConnector.ExecTransaction(sSQL)
            '-------------------------------------------------
            If InsertSyncFixScripts Then
                InsertSyncFixScripts = typConnection.dbcConnector.CommitTransaction
            End If
            If InsertSyncFixScripts = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Resets the connector's stored error after it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
            '=================================================
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Chooses insert or update by ID. A lookup result with ID 0 means no matching row, so the
    ''' entity is inserted; otherwise the row with that ID is updated. For example, an existing
    ''' entity with ID 12 runs the UPDATE ending WHERE [ID] = 12, while an entity with ID 0 is
    ''' inserted unless a row with ID 0 exists.
    ''' </summary>
    Shared Function SaveSyncFixScripts(typSyncFixScripts As LANTAVIA.Entities.cls_SyncFixScripts, typConnection As IConnectionVars) As Boolean

        SaveSyncFixScripts = False
        If GetSyncFixScripts(typSyncFixScripts.ID, typConnection).ID = 0 Then
            SaveSyncFixScripts = InsertSyncFixScripts(typSyncFixScripts, typConnection)
        Else
            SaveSyncFixScripts = UpdateSyncFixScripts(typSyncFixScripts, typConnection)
        End If

    End Function

    ''' <summary>
    ''' Builds the INSERT text, or reports and returns an empty string when SQLStatement is empty.
    ''' ID is not written. DateEntered and LastUpdated come from the server's getdate(), so the
    ''' entity's own values for those two are ignored.
    ''' </summary>
    Shared Function GetSQL_Insert_SyncFixScripts(typSyncFixScripts As LANTAVIA.Entities.cls_SyncFixScripts, typConnection As IConnectionVars) As String

        GetSQL_Insert_SyncFixScripts = ""
        Try
            With typSyncFixScripts
                'To add condition if record mandatory field is empty. Return ""
                If .SQLStatement = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[SQLStatement] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Insert_SyncFixScripts
                End If

                GetSQL_Insert_SyncFixScripts = " INSERT INTO [SyncFixScripts] "
                GetSQL_Insert_SyncFixScripts += " ( "
                GetSQL_Insert_SyncFixScripts += "  [Name] "
                GetSQL_Insert_SyncFixScripts += ", [SQLStatement] "
                GetSQL_Insert_SyncFixScripts += ", [EnteredByID] "
                GetSQL_Insert_SyncFixScripts += ", [DateEntered] "
                GetSQL_Insert_SyncFixScripts += ", [LastUpdated] "
                GetSQL_Insert_SyncFixScripts += ", [LastUserID] "
                GetSQL_Insert_SyncFixScripts += ", [LastExecuted] "
                GetSQL_Insert_SyncFixScripts += ", [Notes] "
                GetSQL_Insert_SyncFixScripts += " ) "
                GetSQL_Insert_SyncFixScripts += " VALUES "
                GetSQL_Insert_SyncFixScripts += " ( "
                ' Strings are passed through Str2SQL and LastExecuted through Date2SQL before
                ' concatenation, while the two user IDs are appended as bare numbers. With
                ' EnteredByID 5 and LastUserID 8, the middle of the values list reads ", 5,
                ' getdate(), getdate(), 8, ".
                GetSQL_Insert_SyncFixScripts += "  " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_SyncFixScripts += ", " & typConnection.dbcConnector.Str2SQL(.SQLStatement)
                GetSQL_Insert_SyncFixScripts += ", " & .EnteredByID
                GetSQL_Insert_SyncFixScripts += ", getdate() " 'Entered date is current system date
                GetSQL_Insert_SyncFixScripts += ", getdate() " 'Last updated date is current system date
                GetSQL_Insert_SyncFixScripts += ", " & .LastUserID
                GetSQL_Insert_SyncFixScripts += ", " & typConnection.dbcConnector.Date2SQL(.LastExecuted)
                GetSQL_Insert_SyncFixScripts += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_SyncFixScripts += " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller still receives executable text: EXEC LogCriticalError
            ' 'GetSQL_Insert_SyncFixScripts'. InsertSyncFixScripts then executes this in place of
            ' the insert.
            GetSQL_Insert_SyncFixScripts = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row with the entity's ID, with the same
    ''' empty-SQLStatement rule as the insert. Unlike the insert, DateEntered is taken from the
    ''' entity, so the entity must still hold the value loaded from the row or that column is
    ''' overwritten; only LastUpdated uses server time.
    ''' </summary>
    Shared Function GetSQL_Update_SyncFixScripts(typSyncFixScripts As LANTAVIA.Entities.cls_SyncFixScripts, typConnection As IConnectionVars) As String

        GetSQL_Update_SyncFixScripts = ""
        Try
            With typSyncFixScripts
                'To add condition if record mandatory field is empty. Return ""
                If .SQLStatement = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[SQLStatement] cannot be empty.", MsgBoxStyle.Critical)
                    Return GetSQL_Update_SyncFixScripts
                End If

                GetSQL_Update_SyncFixScripts = " UPDATE [SyncFixScripts] "
                GetSQL_Update_SyncFixScripts += " SET "
                GetSQL_Update_SyncFixScripts += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_SyncFixScripts += ", [SQLStatement] = " & typConnection.dbcConnector.Str2SQL(.SQLStatement)
                GetSQL_Update_SyncFixScripts += ", [EnteredByID] = " & .EnteredByID
                GetSQL_Update_SyncFixScripts += ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                GetSQL_Update_SyncFixScripts += ", [LastUpdated] = getdate() " 'Last updated date is set to current system date
                GetSQL_Update_SyncFixScripts += ", [LastUserID] = " & .LastUserID
                GetSQL_Update_SyncFixScripts += ", [LastExecuted] = " & typConnection.dbcConnector.Date2SQL(.LastExecuted)
                GetSQL_Update_SyncFixScripts += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_SyncFixScripts += " WHERE "
                GetSQL_Update_SyncFixScripts += " [ID] "
                GetSQL_Update_SyncFixScripts += " = "
                ' For ID 12 the statement ends " WHERE  [ID]  = 12".
                GetSQL_Update_SyncFixScripts += .ID.ToString
            End With
        Catch ex As Exception
            ' The returned text calls LogCriticalError with this method's name, and
            ' UpdateSyncFixScripts executes it instead of an update.
            GetSQL_Update_SyncFixScripts = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Only builds the DELETE text for the entity's ID; nothing here executes it. For ID 12 it
    ''' yields " DELETE [SyncFixScripts]  WHERE  [ID] = 12".
    ''' </summary>
    Shared Function GetSQL_Delete_SyncFixScripts(typSyncFixScripts As LANTAVIA.Entities.cls_SyncFixScripts, typConnection As IConnectionVars) As String

        GetSQL_Delete_SyncFixScripts = ""
        Try
            GetSQL_Delete_SyncFixScripts = " DELETE [SyncFixScripts] "
            GetSQL_Delete_SyncFixScripts += " WHERE "
            GetSQL_Delete_SyncFixScripts += " [ID] = " & typSyncFixScripts.ID
        Catch ex As Exception
            GetSQL_Delete_SyncFixScripts = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Selects every column and appends sCondition verbatim after the FROM, so the caller supplies
    ''' the whole clause, including the WHERE keyword. The default empty string selects every row.
    ''' </summary>
    Shared Function GetSQL_SyncFixScripts(typConnection As IConnectionVars, Optional sCondition As String = "") As String

        GetSQL_SyncFixScripts = ""
        Try
            GetSQL_SyncFixScripts = " SELECT "
            GetSQL_SyncFixScripts += "  [ID] "
            GetSQL_SyncFixScripts += ", [Name] "
            GetSQL_SyncFixScripts += ", [SQLStatement] "
            GetSQL_SyncFixScripts += ", [EnteredByID] "
            GetSQL_SyncFixScripts += ", [DateEntered] "
            GetSQL_SyncFixScripts += ", [LastUpdated] "
            GetSQL_SyncFixScripts += ", [LastUserID] "
            GetSQL_SyncFixScripts += ", [LastExecuted] "
            GetSQL_SyncFixScripts += ", [Notes] "
            GetSQL_SyncFixScripts += " FROM [SyncFixScripts] "
            GetSQL_SyncFixScripts += sCondition
        Catch ex As Exception
            GetSQL_SyncFixScripts = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID as " WHERE [ID] = n" and passes it to the String overload, so an ID with no row
    ''' yields a new empty entity.
    ''' </summary>
    Shared Function GetSyncFixScripts(lSyncFixScriptsID As Long, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SyncFixScripts

        GetSyncFixScripts = New LANTAVIA.Entities.cls_SyncFixScripts
        Try

            GetSyncFixScripts = GetSyncFixScripts(" WHERE [ID] = " & lSyncFixScriptsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first entity matching the search clause, or a new empty entity when nothing
    ''' matches; any further matches are ignored.
    ''' </summary>
    Shared Function GetSyncFixScripts(sSearchClause As String, typConnection As IConnectionVars) As LANTAVIA.Entities.cls_SyncFixScripts

        Try

            Dim sSQL As String = GetSQL_SyncFixScripts(typConnection, sSearchClause)
            Dim lstReturns As List(Of LANTAVIA.Entities.cls_SyncFixScripts) = Populate_SyncFixScriptsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstReturns.Count > 0 Then
                Return lstReturns(0)
            Else
                Return New LANTAVIA.Entities.cls_SyncFixScripts
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns every entity matching the clause. The list is created before the Try, so an
    ''' exception leaves it empty.
    ''' </summary>
    Shared Function GetSyncFixScriptsList(sSearchClause As String, typConnection As IConnectionVars) As List(Of LANTAVIA.Entities.cls_SyncFixScripts)

        GetSyncFixScriptsList = New List(Of LANTAVIA.Entities.cls_SyncFixScripts)
        Try

            Dim sSQL As String = GetSQL_SyncFixScripts(typConnection, sSearchClause)
            GetSyncFixScriptsList = Populate_SyncFixScriptsList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Exist"

    ''' <summary>
    ''' Tells whether a row other than the one with ID lExceptID already uses the name sCode; pass
    ''' the edited record's ID so it does not match itself. For example, renaming record 7 to X
    ''' returns True only if some row other than 7 is named X. The default 0 builds AND [ID]
    ''' &lt;&gt; 0.
    ''' </summary>
    Shared Function IsExist_SyncFixScripts(sCode As String, typConnection As IConnectionVars, Optional lExceptID As Long = 0) As Boolean

        IsExist_SyncFixScripts = False
        Try
            Dim sSQL As String = GetSQL_SyncFixScripts(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID.ToString)

            Dim dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An error status is reported and returns False, and any status other than the three
            ' listed falls through to the initial False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case LANTAVIA.Enums.TrueFalseErrorType.True_For_Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True_For_Yes '--- Record exist
                    Return True
                Case LANTAVIA.Enums.TrueFalseErrorType.True_For_No '--- Record not exist
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
