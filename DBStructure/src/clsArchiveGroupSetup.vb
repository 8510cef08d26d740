' Loads ArchiveGroupSetup rows into cls_ArchiveGroupSetup objects and writes them back as SQL text
' built by string concatenation. Reads go from GetArchiveGroupSetup or GetArchiveGroupSetupList
' through GetSQL_ArchiveGroupSetup, then dbcConnector.GetDataSet, then
' Populate_ArchiveGroupSetupList. Writes use the transaction on the shared dbcConnector:
' BeginTransaction first, then ExecTransaction with text from the GetSQL_Insert or GetSQL_Update
' builders, then CommitTransaction on success or RollbackTransaction otherwise. Exceptions caught
' here are passed to chlHandler.Err_Handler and are not rethrown, so callers get a default value
' (False, an empty list, an empty object or Nothing).
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports System.Reflection
Imports LANTAVIA.Enums

Public Class clsArchiveGroupSetup

    ''' <summary>
    ''' DatasetIsEmpty returns a three-way result. On Error the connector's stored exception is
    ''' reported and an empty list comes back. On False each row of the first table becomes a new
    ''' object. Any other result, meaning no rows, also gives an empty list. A DBNull in a column
    ''' read without a check raises an exception, which is caught here, so the rows added before it
    ''' are still returned.
    ''' </summary>
    Public Shared Function Populate_ArchiveGroupSetupList(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars) As List(Of cls_ArchiveGroupSetup)
        Dim lstArchiveGroupSetups As New List(Of cls_ArchiveGroupSetup)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error 'Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False 'Data available
                    For Each myRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typCurrentArchiveGroupSetup As New cls_ArchiveGroupSetup
                        typCurrentArchiveGroupSetup.ID = myRow("ID")
                        typCurrentArchiveGroupSetup.ArchiveTableGroupID = myRow("ArchiveTableGroupID")
                        typCurrentArchiveGroupSetup.MonthsToKeep = myRow("MonthsToKeep")
                        typCurrentArchiveGroupSetup.ArchiveFlag = myRow("ArchiveFlag")
                        typCurrentArchiveGroupSetup.PurgeOnlyFlag = myRow("PurgeOnlyFlag")
                        ' The two date columns may be null, and the entity then keeps its default
                        ' date.
                        If Not IsDBNull(myRow("LastArchivedDate")) Then typCurrentArchiveGroupSetup.LastArchivedDate = myRow("LastArchivedDate")
                        If Not IsDBNull(myRow("ArchivedUpToDate")) Then typCurrentArchiveGroupSetup.ArchivedUpToDate = myRow("ArchivedUpToDate")
                        typCurrentArchiveGroupSetup.LastArchiveSucceededFlag = myRow("LastArchiveSucceededFlag")
                        typCurrentArchiveGroupSetup.Active = myRow("Active")

                        lstArchiveGroupSetups.Add(typCurrentArchiveGroupSetup)
                        ' Clearing the loop variable does not affect the enumeration, because the
                        ' next iteration assigns it again.
                        myRow = Nothing
                    Next
                Case Else 'No data
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lstArchiveGroupSetups
    End Function

    ''' <summary>
    ''' Sends one UPDATE in its own transaction. The result is the ExecTransaction outcome, then
    ''' replaced by the commit outcome, so a failed commit is treated like a failed statement.
    ''' </summary>
    Public Shared Function UpdateArchiveGroupSetup(ByVal typArchiveGroupSetup As cls_ArchiveGroupSetup, ByVal typConnection As IConnectionVars) As Boolean
        ' The function name serves as the return variable. Setting it False first makes the
        ' exception path return False.
        UpdateArchiveGroupSetup = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Update_ArchiveGroupSetup(typArchiveGroupSetup, typConnection)
            UpdateArchiveGroupSetup = typConnection.dbcConnector.ExecTransaction(sSQL)

            If UpdateArchiveGroupSetup Then
                UpdateArchiveGroupSetup = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not UpdateArchiveGroupSetup Then
                ' Runs when either the statement or the commit failed. The error reported is the
                ' one the connector stored, not an exception raised here.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' Rolls back even if BeginTransaction itself threw.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as UpdateArchiveGroupSetup for a single INSERT.
    ''' </summary>
    Public Shared Function InsertArchiveGroupSetup(ByVal typArchiveGroupSetup As cls_ArchiveGroupSetup, ByVal typConnection As IConnectionVars) As Boolean
        InsertArchiveGroupSetup = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_ArchiveGroupSetup(typArchiveGroupSetup, typConnection)
            InsertArchiveGroupSetup = typConnection.dbcConnector.ExecTransaction(sSQL)

            If InsertArchiveGroupSetup Then
                InsertArchiveGroupSetup = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertArchiveGroupSetup Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' After the failure has been reported, the connector's stored error exception is
                ' cleared.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' All group rows and all module flags are written in one transaction, so either everything
    ''' commits or everything rolls back. With an empty group list, the module flags are still
    ''' written and committed.
    ''' </summary>
    Public Shared Function SaveArchiveGroupSetups(ByVal lstArchiveGroupSEtups As List(Of cls_ArchiveGroupSetup), ByVal lstModules As List(Of cls_Param), ByVal typConnection As IConnectionVars) As Boolean
        Dim bReturnVal As Boolean
        ' Starts True because only a failed group statement can make it False before the module
        ' loop runs; with no groups, nothing does.
        Dim bDBResult As Boolean = True
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String
            For Each typArchiveGroupSetup As cls_ArchiveGroupSetup In lstArchiveGroupSEtups
                ' An ID above zero means the row already exists and is updated. Zero or a negative
                ' ID gives an INSERT. For example, ID 12 becomes an UPDATE ending in WHERE [ID] =
                ' 12, and ID 0 becomes a new row.
                If typArchiveGroupSetup.ID > 0 Then
                    sSQL = GetSQL_Update_ArchiveGroupSetup(typArchiveGroupSetup, typConnection)
                Else
                    sSQL = GetSQL_Insert_ArchiveGroupSetup(typArchiveGroupSetup, typConnection)
                End If
                bDBResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Stops at the first failed statement, so the remaining groups are never sent.
                If Not bDBResult Then Exit For
            Next

            For Each typParam As cls_Param In lstModules
                ' This guard carries a failure from the group loop into this loop, so no module
                ' update runs after a group failed.
                If Not bDBResult Then Exit For
                ' Only NumField1 of each Param row is written, keyed by its ID. Both values are
                ' concatenated as text.
                sSQL = "UPDATE Param SET NumField1 = " & typParam.NumField1 & " WHERE ID = " & typParam.ID
                bDBResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bDBResult Then Exit For
            Next

            If bDBResult Then
                ' The commit result replaces the statement result, so a failed commit falls into
                ' the rollback below.
                bDBResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bDBResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If
            ' Set only when no exception occurred. The Catch block sets it to False.
            bReturnVal = bDBResult
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
            bReturnVal = False
        End Try
        Return bReturnVal
    End Function

    ''' <summary>
    ''' Builds a single INSERT statement. ID is left out of the column list, and dates are formatted
    ''' through Date2SQL. On an exception the text becomes an EXEC LogCriticalError call naming this
    ''' method, so a caller that runs the returned text executes that call instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ArchiveGroupSetup(ByVal typArchiveGroupSetup As cls_ArchiveGroupSetup, ByVal typConnection As IConnectionVars) As String
        GetSQL_Insert_ArchiveGroupSetup = ""
        Try
            With typArchiveGroupSetup
                ' Overwrites the empty default set above.
                GetSQL_Insert_ArchiveGroupSetup = " INSERT INTO [ArchiveGroupSetup] "
                GetSQL_Insert_ArchiveGroupSetup &= " ( "
                GetSQL_Insert_ArchiveGroupSetup &= "  [ArchiveTableGroupID] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [MonthsToKeep] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [ArchiveFlag] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [PurgeOnlyFlag] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [LastArchivedDate] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [ArchivedUpToDate] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [LastArchiveSucceededFlag] "
                GetSQL_Insert_ArchiveGroupSetup &= ", [Active] "
                GetSQL_Insert_ArchiveGroupSetup &= " ) "
                GetSQL_Insert_ArchiveGroupSetup &= " VALUES "
                GetSQL_Insert_ArchiveGroupSetup &= " ( "
                GetSQL_Insert_ArchiveGroupSetup &= "  " & .ArchiveTableGroupID
                GetSQL_Insert_ArchiveGroupSetup &= ", " & .MonthsToKeep
                GetSQL_Insert_ArchiveGroupSetup &= ", " & .ArchiveFlag
                GetSQL_Insert_ArchiveGroupSetup &= ", " & .PurgeOnlyFlag
                GetSQL_Insert_ArchiveGroupSetup &= ", " & typConnection.dbcConnector.Date2SQL(.LastArchivedDate)
                GetSQL_Insert_ArchiveGroupSetup &= ", " & typConnection.dbcConnector.Date2SQL(.ArchivedUpToDate)
                GetSQL_Insert_ArchiveGroupSetup &= ", " & .LastArchiveSucceededFlag
                GetSQL_Insert_ArchiveGroupSetup &= ", " & .Active
                GetSQL_Insert_ArchiveGroupSetup &= " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_ArchiveGroupSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets only the group, retention, flag and Active columns, matched on
    ''' the object's ID. For example, ID 7 ends with WHERE [ID] = 7. Fails in the same way as the
    ''' insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_ArchiveGroupSetup(ByVal typArchiveGroupSetup As cls_ArchiveGroupSetup, ByVal typConnection As IConnectionVars) As String
        GetSQL_Update_ArchiveGroupSetup = ""
        Try
            With typArchiveGroupSetup
                GetSQL_Update_ArchiveGroupSetup = " UPDATE [ArchiveGroupSetup] "
                GetSQL_Update_ArchiveGroupSetup &= " SET "
                GetSQL_Update_ArchiveGroupSetup &= " [ArchiveTableGroupID] = " & .ArchiveTableGroupID
                GetSQL_Update_ArchiveGroupSetup &= ", [MonthsToKeep] = " & .MonthsToKeep
                GetSQL_Update_ArchiveGroupSetup &= ", [ArchiveFlag] = " & .ArchiveFlag
                GetSQL_Update_ArchiveGroupSetup &= ", [PurgeOnlyFlag] = " & .PurgeOnlyFlag
                'LastArchivedDate, & ArchivedUpToDate & LastArchiveSucceededFlag are not posted here
                GetSQL_Update_ArchiveGroupSetup &= ", [Active] = " & .Active
                GetSQL_Update_ArchiveGroupSetup &= " WHERE "
                GetSQL_Update_ArchiveGroupSetup &= " [ID] "
                GetSQL_Update_ArchiveGroupSetup &= " = "
                GetSQL_Update_ArchiveGroupSetup &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_ArchiveGroupSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE matched on the object's ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ArchiveGroupSetup(ByVal typArchiveGroupSetup As cls_ArchiveGroupSetup, ByVal typConnection As IConnectionVars) As String
        Try
            GetSQL_Delete_ArchiveGroupSetup = " DELETE [ArchiveGroupSetup] "
            GetSQL_Delete_ArchiveGroupSetup &= " WHERE "
            GetSQL_Delete_ArchiveGroupSetup &= " [ID] = " & typArchiveGroupSetup.ID
        Catch ex As Exception
            GetSQL_Delete_ArchiveGroupSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so the caller supplies its leading keyword, such
    ''' as " WHERE [ID] = 5". An empty condition selects every row. The column names match those
    ''' that Populate_ArchiveGroupSetupList reads.
    ''' </summary>
    Public Shared Function GetSQL_ArchiveGroupSetup(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Try
            GetSQL_ArchiveGroupSetup = " SELECT "
            GetSQL_ArchiveGroupSetup &= "  [ID] "
            GetSQL_ArchiveGroupSetup &= ", [ArchiveTableGroupID] "
            GetSQL_ArchiveGroupSetup &= ", [MonthsToKeep] "
            GetSQL_ArchiveGroupSetup &= ", [ArchiveFlag] "
            GetSQL_ArchiveGroupSetup &= ", [PurgeOnlyFlag] "
            GetSQL_ArchiveGroupSetup &= ", [LastArchivedDate] "
            GetSQL_ArchiveGroupSetup &= ", [ArchivedUpToDate] "
            GetSQL_ArchiveGroupSetup &= ", [LastArchiveSucceededFlag] "
            GetSQL_ArchiveGroupSetup &= ", [Active] "
            GetSQL_ArchiveGroupSetup &= " FROM [ArchiveGroupSetup] "
            GetSQL_ArchiveGroupSetup &= sCondition
        Catch ex As Exception
            GetSQL_ArchiveGroupSetup = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and hands off to the string overload. For example, 42 gives
    ''' " WHERE [ID] = 42". The new object assigned first is replaced by whatever that overload
    ''' returns, which can be Nothing.
    ''' </summary>
    Public Shared Function GetArchiveGroupSetup(ByVal lArchiveGroupSetupID As Int64, ByVal typConnection As IConnectionVars) As cls_ArchiveGroupSetup
        GetArchiveGroupSetup = New cls_ArchiveGroupSetup
        Try
            GetArchiveGroupSetup = GetArchiveGroupSetup(" WHERE [ID] = " & lArchiveGroupSetupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' When several rows match, only the first is returned. When none match, a new empty object is
    ''' returned. If an exception occurs before the result is assigned, Nothing is returned.
    ''' </summary>
    Public Shared Function GetArchiveGroupSetup(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ArchiveGroupSetup
        GetArchiveGroupSetup = Nothing
        Try
            Dim sSQL As String
            sSQL = GetSQL_ArchiveGroupSetup(typConnection, sSearchClause)

            Dim lstArchiveGroupSetups As List(Of cls_ArchiveGroupSetup)
            lstArchiveGroupSetups = Populate_ArchiveGroupSetupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstArchiveGroupSetups.Count > 0 Then
                GetArchiveGroupSetup = lstArchiveGroupSetups(0)
            Else
                GetArchiveGroupSetup = New cls_ArchiveGroupSetup
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Starts with an empty list, which is returned if the query or its population throws before
    ''' the assignment below.
    ''' </summary>
    Public Shared Function GetArchiveGroupSetupList(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As List(Of cls_ArchiveGroupSetup)
        GetArchiveGroupSetupList = New List(Of cls_ArchiveGroupSetup)
        Try
            Dim sSQL As String
            sSQL = GetSQL_ArchiveGroupSetup(typConnection, sSearchClause)
            GetArchiveGroupSetupList = Populate_ArchiveGroupSetupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

End Class
