' Maps rows of the DebugLog table to cls_DebugLog entries and writes entries back. Reads build
' SELECT text with GetSQL_DebugLog and run it through the connector's GetDataSet.
' Populate_DebugLogList turns the result into a list, which GetDebugLog and GetDebugLogList wrap.
' For writes, SaveDebugLog looks the entry up by ID and picks InsertDebugLog or UpdateDebugLog.
' Each of those builds its statement with a GetSQL_ function and runs it in a transaction on the
' connector held by typConnection. Failures are passed to typConnection's handler rather than
' thrown, so callers see them only as False, an empty list, or an empty or missing entry.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Connector
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities


''' /// <summary>
''' /// DBStructure - Table Debug Log
''' /// </summary>
Public Class clsDebugLog

#Region "Select"
    ''' /// <summary>
    ''' /// Populate Debug Log - Common Function
    ''' /// </summary>
''' /// <param name="dtsDataset"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function Populate_DebugLogList(ByVal dtsDataset As System.Data.DataSet,
                                    ByVal typConnection As IConnectionVars) As List(Of cls_DebugLog)
        ' The list is returned in every case. It stays empty on an error and holds only the rows
        ' already added if a conversion throws partway through the loop.
        Dim lstDebugLogs As New List(Of cls_DebugLog)
        Dim enmDatasetStatus As LANTAVIA.Enums.TrueFalseErrorType
        Dim sErrText As String = ""

        Try
            ' DatasetIsEmpty gives a three-way result. KO is treated as an error and reported, and
            ' only OK fills the list. Any other value leaves the list empty without reporting
            ' anything.
            enmDatasetStatus = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If enmDatasetStatus <> LANTAVIA.Enums.TrueFalseErrorType.KO Then
                If enmDatasetStatus = LANTAVIA.Enums.TrueFalseErrorType.OK Then
                    ' Only the first table is read, and the column names must match those selected
                    ' by GetSQL_DebugLog.
                    For Each resRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typDebugLog As New cls_DebugLog
                        ' ID, UserID and LineNumber are converted with CLng and CInt, which throw
                        ' on DBNull; the catch below then reports it. LogWhen is the only column
                        ' checked for DBNull, and the field keeps its default when the column is
                        ' null. The text columns use ToString, which turns DBNull into an empty
                        ' string.
                        typDebugLog.ID = CLng(resRow.Item("ID"))
                        typDebugLog.UserID = CLng(resRow.Item("UserID"))
                        If Not IsDBNull(resRow.Item("LogWhen")) Then typDebugLog.LogWhen = CDate(resRow.Item("LogWhen"))
                        typDebugLog.Version = resRow.Item("Version").ToString
                        typDebugLog.FilePath = resRow.Item("FilePath").ToString
                        typDebugLog.LineNumber = CInt(resRow.Item("LineNumber"))
                        typDebugLog.MemberName = resRow.Item("MemberName").ToString
                        typDebugLog.CallStack = resRow.Item("CallStack").ToString
                        typDebugLog.DebugMessage = resRow.Item("DebugMessage").ToString
                        typDebugLog.MachineName = resRow.Item("MachineName").ToString
                        lstDebugLogs.Add(typDebugLog)
                    Next
                End If
            Else
                ' The connector's stored error is reported here but not cleared, unlike the
                ' failure path of InsertDebugLog.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                typConnection.dbcConnector.GetErrorException,
                                                MsgBoxStyle.Critical)
            End If

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try

        Return lstDebugLogs
    End Function

#End Region
#Region "Update"
    ''' /// <summary>
    ''' /// Update Debug Log
    ''' /// </summary>
''' /// <param name="typDebugLog"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function UpdateDebugLog(ByVal typDebugLog As cls_DebugLog,
                                     ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim bRet = False
        Try
            ' The transaction is opened before the SQL is built. If validation in
            ' GetSQL_Update_DebugLog fails, the empty text it returns is still passed to
            ' ExecTransaction, and that result decides whether the rollback branch runs.
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_DebugLog(typDebugLog, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' A commit is only attempted after the statement succeeded. A failed commit leaves
            ' bRet False and falls into the same rollback and report branch, so True means both
            ' execution and commit succeeded.
            If bRet Then bRet = typConnection.dbcConnector.CommitTransaction()

            If Not bRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     MsgBoxStyle.Critical)
            End If

        Catch Exc As Exception
            ' Any exception from BeginTransaction, ExecTransaction or CommitTransaction lands
            ' here. The open transaction is rolled back before the error is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
        Return bRet
    End Function
#End Region

#Region "Insert"
    ''' /// <summary>
    ''' /// Insert Debug Log
    ''' /// </summary>
''' /// <param name="typDebugLog"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function InsertDebugLog(ByVal typDebugLog As cls_DebugLog,
                                     ByVal typConnection As IConnectionVars) As Boolean
        Dim sSQL As String
        Dim bRet = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' Validation failures are reported inside GetSQL_Insert_DebugLog. The empty text it
            ' then returns still goes to ExecTransaction below.
            sSQL = GetSQL_Insert_DebugLog(typDebugLog, typConnection)

            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' bRet is True only when the insert ran and the commit succeeded. Either failure leads
            ' to the rollback branch.
            If bRet Then bRet = typConnection.dbcConnector.CommitTransaction()

            If Not bRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                     typConnection.dbcConnector.GetErrorException,
                                                     MsgBoxStyle.Critical)
                ' The connector's error is cleared after it is reported, so a later
                ' GetErrorException on the same connector does not return this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch Exc As Exception
            ' Exceptions roll back the open transaction and are reported, but the connector error
            ' is not cleared on this path.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
        Return bRet
    End Function
#End Region

#Region "Save"
    ''' /// <summary>
    ''' /// Save Debug Log
    ''' /// </summary>
''' /// <param name="typDebugLog"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function SaveDebugLog(ByVal typDebugLog As cls_DebugLog,
                                   ByVal typConnection As IConnectionVars) As Boolean
        ' A lookup that returns an entry with ID 0 sends the entry to InsertDebugLog; any
        ' other ID updates the row whose ID is the entry's own ID. The lookup result is used
        ' only for this test and its field values are discarded.
        ' When the lookup fails and returns Nothing, the entry's own ID decides instead.
        Dim typFound As cls_DebugLog = GetDebugLog(typDebugLog.ID, typConnection)
        If typFound Is Nothing Then typFound = typDebugLog
        ' The result is checked against ID 0 only. Any nonzero ID, whether from the database row
        ' or from the entry itself, leads to an update.
        If typFound.ID = 0 Then
            Return InsertDebugLog(typDebugLog, typConnection)
        Else
            ' The update targets the entry's own ID. For example, an entry with ID 42 produces an
            ' UPDATE ending in WHERE [ID] = 42 and overwrites every other column of that row.
            Return UpdateDebugLog(typDebugLog, typConnection)
        End If
    End Function
#End Region

#Region "SQL"
    ''' /// <summary>
    ''' /// Get SQL INSERT string
    ''' /// </summary>
''' /// <param name="typDebugLog"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function GetSQL_Insert_DebugLog(ByVal typDebugLog As cls_DebugLog,
                                               ByVal typConnection As IConnectionVars) As String
        ' Fields are checked in a fixed order: Version, FilePath, MemberName, CallStack,
        ' DebugMessage, MachineName. Only the first empty one is reported, and an empty string is
        ' returned. VB's = treats Nothing as equal to "", so unset strings fail too.
        Dim sSQL As String = ""
        Try
            With typDebugLog
                If .Version = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[Version] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .FilePath = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[FilePath] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .MemberName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[MemberName] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .CallStack = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[CallStack] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .DebugMessage = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[DebugMessage] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .MachineName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[MachineName] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' ID is not in the column list, so the inserted row's ID comes from the database
                ' side, not from the entry.
                sSQL = " INSERT INTO [DebugLog] "
                sSQL &= " ( "
                sSQL &= "  [UserID] "
                sSQL &= ", [LogWhen] "
                sSQL &= ", [Version] "
                sSQL &= ", [FilePath] "
                sSQL &= ", [LineNumber] "
                sSQL &= ", [MemberName] "
                sSQL &= ", [CallStack] "
                sSQL &= ", [DebugMessage] "
                sSQL &= ", [MachineName] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Numeric fields are concatenated as they are, while dates and strings go through
                ' the connector's Date2SQL and Str2SQL to become literals. For example, UserID 7
                ' and LineNumber 120 add "  7" and ", 120" to the VALUES list.
                sSQL &= "  " & .UserID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Version)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FilePath)
                sSQL &= ", " & .LineNumber
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MemberName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CallStack)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DebugMessage)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MachineName)
                sSQL &= " ) "
            End With

        Catch Exc As Exception
            ' On an exception the method returns an EXEC LogCriticalError statement naming this
            ' method instead of an empty string. A caller that runs the returned text executes
            ' that call rather than the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' /// <summary>
    ''' /// Get SQL UPDATE string
    ''' /// </summary>
''' /// <param name="typDebugLog"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function GetSQL_Update_DebugLog(ByVal typDebugLog As cls_DebugLog,
                                    ByVal typConnection As IConnectionVars) As String
        ' The empty string returned on a validation failure is what UpdateDebugLog passes on to
        ' ExecTransaction.
        Dim sSQL As String = ""
        Try
            With typDebugLog
                ' The same six fields are checked in the same order as for an insert, so a row can
                ' only be updated with all text fields filled.
                If .Version = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[Version] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .FilePath = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[FilePath] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .MemberName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[MemberName] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .CallStack = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[CallStack] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .DebugMessage = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[DebugMessage] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .MachineName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[MachineName] cannot be empty.",
                                                         MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Every column except ID is rewritten, including UserID and LogWhen, so the entry
                ' must carry the full current values and not just the changed ones.
                sSQL = " UPDATE [DebugLog] "
                sSQL &= " SET "
                sSQL &= " [UserID] = " & .UserID
                sSQL &= ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
                sSQL &= ", [Version] = " & typConnection.dbcConnector.Str2SQL(.Version)
                sSQL &= ", [FilePath] = " & typConnection.dbcConnector.Str2SQL(.FilePath)
                sSQL &= ", [LineNumber] = " & .LineNumber
                sSQL &= ", [MemberName] = " & typConnection.dbcConnector.Str2SQL(.MemberName)
                sSQL &= ", [CallStack] = " & typConnection.dbcConnector.Str2SQL(.CallStack)
                sSQL &= ", [DebugMessage] = " & typConnection.dbcConnector.Str2SQL(.DebugMessage)
                sSQL &= ", [MachineName] = " & typConnection.dbcConnector.Str2SQL(.MachineName)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The ID is appended as a bare number. For example, ID 42 ends the text with "
                ' [ID]  = 42", and ID 0 matches no row unless such a row exists.
                sSQL &= .ID
            End With

        Catch Exc As Exception
            ' As in the insert builder, an exception yields an EXEC LogCriticalError statement
            ' naming this method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' /// <summary>
    ''' /// Get SQL DELETE string
    ''' /// </summary>
''' /// <param name="typDebugLog"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function GetSQL_Delete_DebugLog(ByVal typDebugLog As cls_DebugLog,
                                    ByVal typConnection As IConnectionVars) As String
        Dim sSQL As String
        Try
            ' Unlike the insert and update builders, no fields are validated here; only the ID is
            ' used. For example, ID 5 gives " DELETE [DebugLog]  WHERE  [ID] = 5".
            sSQL = " DELETE [DebugLog] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDebugLog.ID
        Catch Exc As Exception
            ' Building this string can only fail on a missing entry. In that case the EXEC
            ' LogCriticalError text is returned instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' /// <summary>
    ''' /// Get SQL SELECT string
    ''' /// </summary>
''' /// <param name="typConnection"></param>
''' /// <param name="sCondition"></param>
''' /// <returns></returns>
    Public Shared Function GetSQL_DebugLog(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                 Optional sCondition As String = "") As String
        Dim sSQL As String
        Try
            ' The column order and names here are the ones Populate_DebugLogList reads by name, so
            ' the two must be changed together.
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [UserID] "
            sSQL &= ", [LogWhen] "
            sSQL &= ", [Version] "
            sSQL &= ", [FilePath] "
            sSQL &= ", [LineNumber] "
            sSQL &= ", [MemberName] "
            sSQL &= ", [CallStack] "
            sSQL &= ", [DebugMessage] "
            sSQL &= ", [MachineName] "
            sSQL &= " FROM [DebugLog] "
            ' sCondition is appended directly after the table name with no separator, so it must
            ' start with a space or a clause keyword, for example " WHERE [ID] = 5". An empty
            ' condition selects every row.
            sSQL &= sCondition
        Catch Exc As Exception
            ' If building the text throws, this method also returns an EXEC LogCriticalError
            ' statement, and the GetDataSet callers run that statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Search"
    ''' /// <summary>
    ''' /// Get DebugLog object by DebugLogID
    ''' </summary>
''' /// <param name="lDebugLogID"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function GetDebugLog(ByVal lDebugLogID As Long,
                                ByVal typConnection As IConnectionVars) As cls_DebugLog
        ' This instance is replaced by the result of the string overload. It is only returned as
        ' it is if building the search clause throws.
        Dim typDebugLog As New cls_DebugLog

        Try
            ' Concatenating the ID into text makes VB pick the String overload below. For example,
            ' ID 5 becomes the clause " WHERE [ID] = 5".
            typDebugLog = GetDebugLog(" WHERE [ID] = " & lDebugLogID, typConnection)

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try

        Return typDebugLog
    End Function

    ''' /// <summary>
    ''' /// Get the Debug Log object given an SQL search clause
    ''' </summary>
''' /// <param name="sSearchClause"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function GetDebugLog(ByVal sSearchClause As String,
                                ByVal typConnection As IConnectionVars) As cls_DebugLog
        Try
            Dim lst As List(Of cls_DebugLog)
            Dim sSQL As String = GetSQL_DebugLog(typConnection, sSearchClause)

            lst = Populate_DebugLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' When several rows match, only the first row of the dataset is returned. When none
            ' match, a new default entry is returned, not Nothing.
            If lst.Count > 0 Then
                Return lst(0)
            Else
                Return New cls_DebugLog()
            End If

        Catch Exc As Exception
            ' After the handler runs, control reaches End Function without a Return, so the caller
            ' receives Nothing. SaveDebugLog handles this case by falling back to the entry it was
            ' given.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try
    End Function

    ''' /// <summary>
    ''' /// Get the list of Debug Logs given an SQL search clause
    ''' </summary>
''' /// <param name="sSearchClause"></param>
''' /// <param name="typConnection"></param>
''' /// <returns></returns>
    Public Shared Function GetDebugLogList(ByVal sSearchClause As String,
                                    ByVal typConnection As IConnectionVars) As List(Of cls_DebugLog)
        ' The empty list is kept only if an exception occurs before Populate_DebugLogList returns.
        ' Otherwise its result replaces it, including the empty or partial lists it returns on
        ' errors.
        Dim lst As New List(Of cls_DebugLog)

        Try
            Dim sSQL = GetSQL_DebugLog(typConnection, sSearchClause)

            ' Errors from the dataset status are reported inside Populate_DebugLogList. Only
            ' exceptions raised while building the SQL or fetching the dataset reach the catch
            ' below.
            lst = Populate_DebugLogList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                 Exc,
                                                 MsgBoxStyle.Critical)
        End Try

        Return lst
    End Function

#End Region

End Class
