' Builds and runs T-SQL that moves one configured table between databases in resumable chunks. On
' the reading side, GetDataToSync checks the sync config and hands off to the config's method
' object, whose GetSelectDataset builds a SELECT from the field attributes. That SELECT can carry
' a TOP limit, GUID lookup joins, filters and resume conditions, and is ordered by ID; it returns
' the rows and a resume key when a full chunk came back. On the writing side, SyncUpdate turns
' each received row into an IF EXISTS UPDATE / ELSE INSERT batch, using GetSQL_Update,
' GetUpdateSQL and GetInsertSQL to turn foreign-key GUID columns back into local IDs. The Update*
' subs store resume markers in SyncConfig, the Param functions build the same kind of query for
' Param rows from the ParamDescHeader/ParamDescField metadata, and bSyncByID switches every path
' between GUID keys and ID keys.
Imports System.ComponentModel
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities

''' <summary>
''' The only state the class keeps is the handler field and the PropertyChanged event; every SQL
''' method receives the connection and sync config it works on as parameters, so a single instance
''' can serve different tables in turn.
''' </summary>
<Serializable>
Public Class clsSync
    Implements INotifyPropertyChanged
    Implements ISyncConfigMethod

    ''' <summary>
    ''' Error handler for the methods that have no typConnection parameter to take chlHandler from:
    ''' PropertyChangedEventHandler, IsDBVersionInValid and GetSQLSelectTableJoins.
    ''' </summary>
    Private _gchlHandler As Handler
    ''' <summary>
    ''' Every date literal sent to SQL and every date stored in SyncConfig uses this format: seconds
    ''' precision with the offset as "+hh:mm", and no fractional seconds.
    ''' </summary>
    Const formatDateTimeOffset As String = "yyyy-MM-dd HH:mm:ss zzz"
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Exceptions thrown by subscribers of PropertyChanged are caught here and reported through
    ''' _gchlHandler, so they never reach the property setter that raised the event.
    ''' </summary>
    Public Function PropertyChangedEventHandler(name As String)
        'This function will raise the event for whatever string value is passed. So for public properties that are bound to a UI control we will call 
        'this method at the end of the setter with the name of the property we want to be updated on the UI.
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Checks that the config can be synced and then hands off to the config's own method object.
    ''' Each failed check returns IsSuccessful = False with a message naming the class and this
    ''' method. When an exception is caught it is logged and reported, and the function then ends
    ''' without a Return, so the caller receives Nothing.
    ''' </summary>
    Public Function GetDataToSync(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig, chunkSize As Integer, lastSyncGUID As Guid, lastSyncID As Long, syncFilters As List(Of cls_Sync.SyncFilter), lastSyncDateTime As DateTimeOffset, bSyncByID As Boolean, Optional ByVal dteProcessStartTime As DateTimeOffset = Nothing) As cls_Sync.SyncResult Implements ISyncConfigMethod.GetDataToSync
        Try
            Dim syncResult As New cls_Sync.SyncResult()
            ' The checks run in this order because the SyncType check dereferences
            ' SyncConfigClassAttributes, which must already be known to be non-null.
            If syncConfig.SyncConfigClassAttributes Is Nothing Then
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName & $" has no class attributes : {System.Reflection.MethodInfo.GetCurrentMethod.Name}"
                Return syncResult
            End If
            If syncConfig.SyncConfigClassAttributes.SyncType Is Nothing Then
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName & $" has no class attributes SyncType : {System.Reflection.MethodInfo.GetCurrentMethod.Name}"
                Return syncResult
            End If
            If syncConfig.SyncConfigClassMethod Is Nothing Then
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName & $" does not have a SyncConfigClassMethod : {System.Reflection.MethodInfo.GetCurrentMethod.Name}"
                Return syncResult
            End If
            ' The call goes through syncConfig.SyncConfigClassMethod rather than Me, so a config
            ' can point at another ISyncConfigMethod implementation. dteProcessStartTime moves
            ' ahead of bSyncByID to match the GetSelectDataset signature.
            syncResult = syncConfig.SyncConfigClassMethod.GetSelectDataset(typConnection, syncConfig, chunkSize, lastSyncGUID, lastSyncID, syncFilters, lastSyncDateTime, dteProcessStartTime, bSyncByID)
            Return syncResult
        Catch ex As Exception
            ' The error text goes to the debug output before the handler is called, so it is
            ' visible even if the handler shows a message box.
            Call clsCommonFunctions.DebugWriteline("ERROR : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " : " & ControlChars.NewLine & ex.Message)
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs the chunk query for one table. Columns and filter conditions are built while
    ''' walking the class fields, the joins go after FROM, and the resume conditions come last. The
    ''' result is IsSuccessful = True with the DataSet, the GUID list and a resume key; it is False
    ''' when the column check or the query fails.
    ''' </summary>
    Public Function GetSelectDataset(
                typConnection As LANTAVIA.Interfaces.IConnectionVars,
                syncConfig As cls_SyncConfig,
                chunkSize As Integer,
                lastSyncGUID As Guid,
                lastSyncID As Long,
                syncFilters As List(Of cls_Sync.SyncFilter),
                lastSyncDateTime As DateTimeOffset,
                dteProcessStartTime As DateTimeOffset,
                bSyncByID As Boolean
            ) As cls_Sync.SyncResult Implements ISyncConfigMethod.GetSelectDataset
        Try
            Dim syncResult As New cls_Sync.SyncResult()
            ' Collects the LEFT JOINs produced while the column list is built. SQL needs them
            ' after FROM, but they are only known while walking the fields, so they are held here
            ' and appended later.
            Dim stbGUIDJoins As New System.Text.StringBuilder
            ' The column check runs before any SQL is built, so a config that names a column the
            ' table lacks never reaches GetDataSet. The result object from the check is reused as
            ' the return value.
            syncResult = CheckSQLColumnsExists(typConnection, syncConfig)
            If syncResult.IsSuccessful = False Then
                Return syncResult
            End If
            Dim sqlBuilder As New System.Text.StringBuilder
            ' Holds the WHERE conditions. A non-zero length means an earlier condition exists, and
            ' that decides whether a connective (AND/OR) must be written before the next one.
            Dim sqlFilterBuilder As New System.Text.StringBuilder
            sqlBuilder.AppendLine("SELECT")
            ' A chunkSize of 0 or less adds no TOP, so every matching row is returned. Such a call
            ' also never produces a resume key, because the full-chunk test further down needs the
            ' row count to equal chunkSize.
            If chunkSize > 0 Then
                sqlBuilder.AppendLine("TOP (" & chunkSize.ToString() & ")")
            End If
            ' Each field can add a select column, a filter condition of its own and conditions on
            ' dependant classes. Every column line ends with a comma, because the fixed
            ' UpdateDateTimeOffset column closes the list.
            For Each field As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim syncFieldAttributes As cls_Sync.Field = field.FieldAttributes
                Dim fieldName As String = field.Name
                ' A non-empty DBFieldName replaces the property name. That name is used for the
                ' column, the filter comparisons and the "GUID" alias suffix.
                If syncFieldAttributes.DBFieldName <> String.Empty Then
                    fieldName = syncFieldAttributes.DBFieldName
                End If
                ' A field is selected when its Sync flag is set, or, in ID mode, when its column
                ' is named ID, so the ID is present for the resume key even if it is not flagged.
                If (syncFieldAttributes IsNot Nothing AndAlso syncFieldAttributes.Sync) Or (bSyncByID AndAlso fieldName = "ID") Then
                    sqlBuilder.Append("[" & syncConfig.SyncConfigClassAttributes.Name & "].")
                    ' Two-part keys are resolved only in GUID mode. The raw column is followed by
                    ' the GUID and Table columns from GetSQL_Get2PartKeyGUID, which also appends
                    ' its joins to stbGUIDJoins.
                    If syncFieldAttributes.LookUpFieldName <> "" And bSyncByID = False Then
                        sqlBuilder.AppendLine($"[{fieldName}],")
                        sqlBuilder.AppendLine(GetSQL_Get2PartKeyGUID(field, syncConfig, stbGUIDJoins, typConnection))
                    ElseIf syncFieldAttributes.GUIDLookup = False Or bSyncByID Then
                        sqlBuilder.AppendLine($"[{fieldName}],")
                    Else
                        sqlBuilder.AppendLine($"[{fieldName}],")
                        ' For lookup tables whose names start with PARAM, the GUID comes from a
                        ' correlated subquery. For other tables it comes from a LEFT JOIN aliased
                        ' <table>_<field>, so two fields that point at the same table get separate
                        ' aliases. Either way the column is named <field>GUID, the name GetGUID
                        ' reads on the receiving side.
                        If syncFieldAttributes.GUIDLookupTable.StartsWith("PARAM") Then
                            sqlBuilder.AppendLine($"[{fieldName.Trim()}GUID] = ( SELECT GUID FROM [{syncFieldAttributes.GUIDLookupTable}] WHERE ID = [{syncConfig.SyncConfigClassAttributes.Name}].{fieldName} ),")
                        Else
                            ' Example: lookup table T and field F give [T_F].GUID AS [FGUID], with
                            ' the join ON [T_F].ID = [Class].[F].
                            sqlBuilder.AppendLine($"[{syncFieldAttributes.GUIDLookupTable}_{fieldName.Trim()}].GUID AS [{fieldName.Trim()}GUID], ")
                            stbGUIDJoins.AppendLine($"LEFT JOIN [{syncFieldAttributes.GUIDLookupTable}] AS [{syncFieldAttributes.GUIDLookupTable}_{fieldName.Trim()}]")
                            stbGUIDJoins.AppendLine($" ON [{syncFieldAttributes.GUIDLookupTable}_{fieldName.Trim()}].ID = [{syncConfig.SyncConfigClassAttributes.Name}].[{fieldName}]")
                        End If
                    End If
                End If
                'In case there is a filter defined in the class field, check its value and put that in the SQL where clause
                If syncFieldAttributes.FilterName <> String.Empty Then
                    ' Filters are matched on FieldName against FilterName, case-insensitively
                    ' through ToUpper. Exactly one match is required: zero matches, or two filters
                    ' with the same name, add no condition.
                    Dim FilteredSyncFilters = syncFilters.Where(Function(f) f.FieldName.ToUpper = syncFieldAttributes.FilterName.ToUpper).ToList()
                    If FilteredSyncFilters.Count = 1 Then
                        Dim FilterToAdd = FilteredSyncFilters(0)
                        ' No connective is written before the first condition. Later conditions
                        ' are joined with OR when the field's lookup table is the class's own
                        ' table, and with AND otherwise.
                        If sqlFilterBuilder.Length > 0 Then
                            'Test if the filtered field is in the same table or in a related table (paretn-child)
                            If syncConfig.SyncConfigClassAttributes.Name.ToUpper = field.FieldAttributes.GUIDLookupTable.ToUpper Then
                                sqlFilterBuilder.AppendLine("OR")
                            Else
                                sqlFilterBuilder.AppendLine("AND")
                            End If
                        End If
                        ' Only numeric and Boolean field types produce a condition, because the
                        ' filter value is compared with an integer ID.
                        Select Case field.FieldType
                            Case GetType(Int64), GetType(Integer), GetType(Double), GetType(Boolean), GetType(Decimal)
                                sqlFilterBuilder.AppendLine(" ( ")
                                sqlFilterBuilder.Append("[" & syncConfig.SyncConfigClassAttributes.Name & "].")
                                ' The filter value is a GUID and is turned into the lookup table's
                                ' local ID. Example: filter value G on field F with lookup table T
                                ' gives [Class].F = ( SELECT ID FROM [T] WHERE GUID = 'G').
                                sqlFilterBuilder.AppendLine($"{fieldName} = ( SELECT ID FROM [{field.FieldAttributes.GUIDLookupTable}] WHERE GUID = '{FilterToAdd.Value.ToString()}')")
                                ' The parentheses around the condition keep the OR local to this
                                ' field, so adding F=0 lets through rows with no parent without
                                ' weakening the other conditions.
                                If syncFieldAttributes.FilterIncludeUnlinked = True Then 'Also include in the results child records that are not linked to a parent
                                    sqlFilterBuilder.AppendLine(" OR ")
                                    sqlFilterBuilder.AppendLine($"{fieldName}=0")
                                End If
                                sqlFilterBuilder.AppendLine(" ) ")
                        End Select
                    End If
                End If
                'Check all the field in the Children tables that are filtered by a PARENT GUID
                If syncFieldAttributes.UseParentFilter Then
                    For Each DependantClass As cls_SyncConfig In syncConfig.SyncConfigDependantClasses
                        For Each ChildField As cls_Sync.ClassField In DependantClass.SyncConfigClassFields
                            If ChildField.FieldAttributes.FilterName <> "" Then
                                Dim ChildFilteredSyncFilters = syncFilters.Where(Function(f) f.FieldName.ToUpper = ChildField.FieldAttributes.FilterName.ToUpper).ToList()
                                If ChildFilteredSyncFilters.Count > 0 Then
                                    Dim FilterToAdd = ChildFilteredSyncFilters(0)
                                    If sqlFilterBuilder.Length > 0 Then
                                        sqlFilterBuilder.AppendLine("AND")
                                    End If
                                    ' The type checked here is the outer field's FieldType, not
                                    ' the child field's.
                                    Select Case field.FieldType
                                        Case GetType(Int64), GetType(Integer), GetType(Double), GetType(Boolean), GetType(Decimal)
                                            sqlFilterBuilder.AppendLine(" ( ")
                                            sqlFilterBuilder.Append("[" & syncFieldAttributes.GUIDLookupTable & "_" & fieldName.Trim & "].")
                                            ' In ID mode the filter value is compared as an ID
                                            ' directly. In GUID mode it is first turned into an ID
                                            ' through the child field's lookup table.
                                            If bSyncByID Then
                                                sqlFilterBuilder.AppendLine($"{ChildField.Name} = {FilterToAdd.Value.ToString()}")
                                            Else
                                                sqlFilterBuilder.AppendLine($"{ChildField.Name} = ( SELECT ID FROM [{ChildField.FieldAttributes.GUIDLookupTable}] WHERE GUID = '{FilterToAdd.Value.ToString()}')")
                                            End If
                                            If syncFieldAttributes.FilterIncludeUnlinked = True Then 'Also include in the results child records that are not linked to a parent
                                                sqlFilterBuilder.AppendLine(" OR ")
                                                sqlFilterBuilder.Append("[" & syncFieldAttributes.GUIDLookupTable & "_" & fieldName.Trim & "].")
                                                sqlFilterBuilder.AppendLine($"{ChildField.Name}=0")
                                            End If
                                            sqlFilterBuilder.AppendLine(" ) ")
                                    End Select

                                End If
                            End If
                        Next
                    Next
                End If
            Next
            ' A default DateTimeOffset (the Nothing passed when no start time is given) has Year
            ' 1. Only a real start time therefore adds the constant ProcessStartTime column to
            ' every row.
            If dteProcessStartTime.Year > 1 Then
                sqlBuilder.AppendLine($"CAST('{dteProcessStartTime.ToString(formatDateTimeOffset)}' AS DateTimeOffset) AS ProcessStartTime,")
            End If
            ' UpdateDateTimeOffset is the last select column and has no trailing comma, which
            ' closes the comma-terminated list built above. GetSQL_Update later compares and
            ' copies this value.
            sqlBuilder.AppendLine(" [" & syncConfig.SyncConfigClassAttributes.Name & "].UpdateDateTimeOffset ")
            sqlBuilder.AppendLine(" FROM ")
            sqlBuilder.AppendLine("[" & syncConfig.SyncConfigClassAttributes.Name & "]")
            ' The joins from the column loop, including those from GetSQL_Get2PartKeyGUID, go
            ' directly after FROM.
            sqlBuilder.AppendLine(stbGUIDJoins.ToString)
            ' Comparing with Nothing tests for the default value, so the date condition is added
            ' only when a previous sync time exists.
            If lastSyncDateTime <> Nothing Then
                If sqlFilterBuilder.Length > 0 Then sqlFilterBuilder.AppendLine("AND")
                ' In the interpolated string {{0}} becomes {0}, which AppendFormat then fills.
                ' Because the format drops fractional seconds, a last sync at 10:00:00.7 becomes
                ' 10:00:00, and the condition asks for UpdateDateTimeOffset >= 10:00:01.
                sqlFilterBuilder.AppendFormat($"[{syncConfig.SyncConfigClassAttributes.Name}].UpdateDateTimeOffset >= DATEADD(s,1,CONVERT(datetimeoffset,'{{0}}'))" & ControlChars.NewLine,
                                 lastSyncDateTime.ToString(formatDateTimeOffset))
            End If
            ' The query resumes after a GUID by comparing IDs with the ID of that GUID's row. If
            ' the GUID is not in the table, the subquery yields NULL, the comparison is unknown,
            ' and no row passes.
            If lastSyncGUID <> Guid.Empty Then
                If sqlFilterBuilder.Length > 0 Then sqlFilterBuilder.AppendLine("AND")
                sqlFilterBuilder.AppendLine($"[{syncConfig.SyncConfigClassAttributes.Name}].ID > (SELECT ID FROM [{syncConfig.SyncConfigClassAttributes.Name}] WHERE GUID = '{lastSyncGUID.ToString()}')")
            End If
            If lastSyncID <> 0 Then
                If sqlFilterBuilder.Length > 0 Then sqlFilterBuilder.AppendLine("AND")
                ' Resumes after a known ID; lastSyncID = 0 means the query starts from the
                ' beginning.
                sqlFilterBuilder.AppendLine($"[{syncConfig.SyncConfigClassAttributes.Name}].ID > {lastSyncID.ToString()}")
            End If
            ' WHERE is written only when at least one condition exists, so a query with no filters
            ' stays valid.
            If sqlFilterBuilder.Length > 0 Then
                sqlBuilder.AppendLine(" WHERE ")
                sqlBuilder.AppendLine(sqlFilterBuilder.ToString)
            End If
            ' The ascending ID order makes the last row of a chunk the one with the highest ID,
            ' which is what both resume conditions compare against on the next call.
            sqlBuilder.AppendLine($"ORDER BY [{syncConfig.SyncConfigClassAttributes.Name}].ID ASC")
            Dim sql As String = sqlBuilder.ToString()
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sql)
            ' Only the Error state of DatasetIsEmpty stops the method; a result with no rows
            ' continues and returns success with empty data.
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                ' Table, warehouse and database names are added to the exception's ExtraInfo
                ' before it is reported, so the error log shows which sync failed.
                typConnection.dbcConnector.GetErrorException.Data("ExtraInfo") &= $"Table being synced was: {syncConfig.FullClassName}, for warehouse: {syncConfig.WarehouseCode} in database: {typConnection.dbcConnector.DatabaseName}"
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                syncResult.IsSuccessful = False
                syncResult.Message = syncConfig.FullClassName & $": {typConnection.dbcConnector.GetErrorException.Message}"
                Return syncResult
            End If
            Dim lastGUID As Guid = Guid.Empty
            Dim lastID As Long = 0
            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                ' A resume key is returned only for a full chunk. With chunkSize 500, a result of
                ' 500 rows returns the last row's GUID (or ID), while 499 rows returns Guid.Empty
                ' and 0, meaning there is no more data.
                If dt.Rows.Count > 0 And dt.Rows.Count = chunkSize Then
                    Dim lastRow As DataRow = dt.Rows(dt.Rows.Count - 1)
                    If bSyncByID Then
                        ' ID mode needs an ID column in the result, which the ID rule in the field
                        ' loop provides when a field maps to ID.
                        lastID = CLng(lastRow("ID"))
                    Else
                        lastGUID = CType(lastRow("GUID"), Guid)
                    End If
                End If
                ' In GUID mode every returned row's GUID is collected, so the caller can track
                ' which records this chunk carried.
                If bSyncByID = False Then
                    For Each dataRow As DataRow In dt.Rows
                        syncResult.SyncResultGUIDs.Add(Guid.Parse(dataRow("GUID").ToString()))
                    Next
                End If
            End If
            syncResult.Data = ds
            syncResult.LastSyncGUID = lastGUID
            syncResult.LastSyncID = lastID
            syncResult.IsSuccessful = True
            Return syncResult
        Catch ex As Exception
            ' After reporting, the function ends without a Return, so the caller receives Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Resolves a foreign key whose target table depends on another field (the key-param field
    ''' named by LookUpFieldName). Param is joined as &lt;field&gt;KeyParam and then as
    ''' &lt;field&gt;RefTable, and RefTable.Description names the target table. It returns the
    ''' select text for &lt;field&gt;GUID and &lt;field&gt;Table, which GetInsertSQL and
    ''' GetUpdateSQL read on the receiving side.
    ''' </summary>
    Public Function GetSQL_Get2PartKeyGUID(classField As cls_Sync.ClassField, syncConfig As cls_SyncConfig, ByRef stbExtraJoins As System.Text.StringBuilder, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String Implements ISyncConfigMethod.GetSQL_Get2PartKeyGUID
        Dim strSQLGUID As String
        Dim intDependantClassCounter As Integer
        ' If no class field has the LookUpFieldName, KeyParamField is Nothing and the next line
        ' throws. There is no Try here, so the exception reaches the caller's Catch.
        Dim KeyParamField = syncConfig.SyncConfigClassFields.Where(Function(field) field.Name = classField.FieldAttributes.LookUpFieldName).FirstOrDefault()
        stbExtraJoins.Append(" LEFT JOIN Param AS [" & classField.Name & "KeyParam] ON [" & classField.Name & "KeyParam].[" & KeyParamField.FieldAttributes.LookupTableFieldName & "] =  [")
        stbExtraJoins.Append(syncConfig.SyncConfigClassAttributes.Name & "].[" & KeyParamField.Name & "]")
        ' LookupTableName must contain a dot; the text after the first dot picks the Param group.
        ' Example: "X.Y" restricts the join to Param = 'Y'.
        stbExtraJoins.AppendLine(" AND [" & classField.Name & "KeyParam].Param = '" & KeyParamField.FieldAttributes.LookupTableName.Split(".")(1) & "'")
        ' The key-param row points through LookupReferenceTableFieldName to a second Param row.
        ' That row's Description holds the name of the table the key refers to.
        stbExtraJoins.Append(" LEFT JOIN Param AS [" & classField.Name & "RefTable] ON [" & classField.Name & "RefTable].ID = [")
        stbExtraJoins.AppendLine(classField.Name & "KeyParam]." & KeyParamField.FieldAttributes.LookupReferenceTableFieldName)
        strSQLGUID = "COALESCE("

        For Each DependantClass As LANTAVIA.Entities.cls_Sync.DependantClass In KeyParamField.DependantClasses
            ' Dependant class names that contain a dot get no join and no COALESCE argument.
            If Not (DependantClass.Name.Contains(".")) Then
                If intDependantClassCounter > 0 Then
                    strSQLGUID &= ","
                End If
                intDependantClassCounter += 1
                ' Aliases are numbered per field. Field F with dependant classes A and B gives
                ' [F1] and [F2], and COALESCE( [F1].[GUID] , [F2].[GUID] ).
                strSQLGUID &= " [" & classField.Name & intDependantClassCounter & "].[GUID] "
                stbExtraJoins.Append("LEFT JOIN [" & DependantClass.Name & "] AS [" & classField.Name & intDependantClassCounter & "] ON [" & classField.Name & intDependantClassCounter & "].ID = [")
                stbExtraJoins.Append(syncConfig.SyncConfigClassAttributes.Name & "].[" & classField.Name & "]")
                ' Each join also requires RefTable.Description to equal its table name. At most
                ' one of the numbered joins matches a given row, and COALESCE takes that join's
                ' GUID.
                stbExtraJoins.AppendLine(" AND [" & classField.Name & "RefTable].Description = '" & DependantClass.Name & "'")
            End If
        Next
        ' SQL Server's COALESCE needs at least two arguments, so a single dependant class has its
        ' GUID column repeated as the second argument.
        If intDependantClassCounter = 1 Then 'Add this extra column if only one field present. This is needed for the Less validation on the target DB (indicated by field
            strSQLGUID &= ", [" & classField.Name & 1 & "].[GUID] " 'attribute "IngoreValidation")
        End If
        ' Both columns end with a comma because GetSelectDataset appends more columns after them,
        ' ending with UpdateDateTimeOffset.
        strSQLGUID &= ") AS " & classField.Name & "GUID,"
        strSQLGUID &= " [" & classField.Name & "RefTable].Description AS " & classField.Name & "Table,"
        Return strSQLGUID
    End Function


    ''' <summary>
    ''' Builds an upsert for one received row. If the key exists, the UPDATE runs only when the
    ''' stored UpdateDateTimeOffset is older than the incoming one; otherwise the row is inserted.
    ''' When the key exists but the stored row is as new or newer, nothing changes.
    ''' </summary>
    Public Function GetSQL_Update(typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal row As DataRow, syncConfig As cls_SyncConfig, bSyncByID As Boolean) As String Implements ISyncConfigMethod.GetSQL_Update
        Try
            Dim sql As New System.Text.StringBuilder
            Dim strSQL As String = String.Empty
            ' The key column follows the sync mode: ID when syncing by ID, GUID otherwise. The
            ' same choice is repeated in the UPDATE's WHERE.
            If bSyncByID Then
                sql.AppendLine("IF EXISTS (SELECT [ID] FROM ")
                sql.AppendLine("[" & syncConfig.TableName & "]")
                sql.AppendLine(" WHERE ID = " & typConnection.dbcConnector.Str2SQL(row("ID")) & ")")
            Else
                sql.AppendLine("IF EXISTS (SELECT [GUID] FROM ")
                sql.AppendLine("[" & syncConfig.TableName & "]")
                sql.AppendLine(" WHERE GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID")) & ")")
            End If
            sql.AppendLine("BEGIN ")

            sql.AppendLine("UPDATE")
            sql.AppendLine("[" & syncConfig.TableName & "]")
            sql.AppendLine("SET")

            ' The SET list from GetUpdateSQL ends with UpdateDateTimeOffset without a comma, so
            ' WHERE can follow it directly.
            Dim strUpdateSQL As String = GetUpdateSQL(typConnection, row, syncConfig, bSyncByID)
            sql.Append(strUpdateSQL)
            sql.AppendLine(" WHERE ")
            If bSyncByID Then
                sql.AppendLine(" ID = " & typConnection.dbcConnector.Str2SQL(row("ID")))
                ' Example: stored 10:00 and incoming 10:05 gives an update; incoming 09:55 affects
                ' zero rows. The ELSE branch does not run because the row exists, so the older
                ' data is dropped.
                sql.AppendLine("AND UpdateDateTimeOffset < " & QuoteSQLLiteral(row("UpdateDateTimeOffset")))
            Else
                sql.AppendLine(" GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID")))
                sql.AppendLine("AND UpdateDateTimeOffset < " & QuoteSQLLiteral(row("UpdateDateTimeOffset")))
            End If
            sql.AppendLine("END ")
            sql.AppendLine("ELSE ")

            ' The insert text opens its own BEGIN, which the END appended next closes, completing
            ' the ELSE branch.
            Dim strInsertSQL As String = GetInsertSQL(typConnection, row, syncConfig, bSyncByID)
            sql.Append(strInsertSQL)
            sql.AppendLine("END")
            Return sql.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the column list and the VALUES list in two StringBuilders side by side. Each field
    ''' appends to both or to neither, which keeps each value in the same position as its column.
    ''' </summary>
    Private Function GetInsertSQL(typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal row As DataRow, syncConfig As cls_SyncConfig, bSyncByID As Boolean) As String
        Try
            Dim sql As New System.Text.StringBuilder
            Dim sqlColumns As New System.Text.StringBuilder
            Dim sqlValues As New System.Text.StringBuilder
            sql.AppendLine("BEGIN ")
            ' In ID mode the source ID is written into the identity column, which requires
            ' IDENTITY_INSERT. It is switched off at the end of the same batch, because SQL Server
            ' allows it on only one table per session.
            If bSyncByID Then
                sql.AppendLine("SET IDENTITY_INSERT [" & syncConfig.TableName & "] ON ")
            End If
            sql.AppendLine("INSERT INTO [" & syncConfig.TableName & "]")
            sqlColumns.AppendLine("(")
            sqlValues.AppendLine("VALUES (")
            For Each field As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim fieldName As String = field.Name
                If field.FieldAttributes.DBFieldName <> String.Empty Then
                    fieldName = field.FieldAttributes.DBFieldName
                End If

                Dim syncFieldAttributes As cls_Sync.Field = field.FieldAttributes
                ' Because VB's And binds tighter than Or, this reads Sync Or (bSyncByID And
                ' fieldName = "ID"). The ID column is therefore inserted in ID mode even when it
                ' is not flagged for sync.
                If syncFieldAttributes IsNot Nothing AndAlso (syncFieldAttributes.Sync Or bSyncByID = True And fieldName = "ID") Then
                    sqlColumns.Append("[" & fieldName & "],")

                    ' DBNull is written as a NULL literal whatever the field's type, before any
                    ' lookup or conversion.
                    If row(fieldName) Is DBNull.Value Then
                        sqlValues.Append("NULL,")
                    Else
                        Dim strGUID As String = String.Empty
                        Dim strLookUpValue As String = String.Empty
                        ' This reads (no GUID lookup And no LookUpFieldName) Or bSyncByID, so in
                        ' ID mode every field takes the plain-value path, foreign keys included.
                        If syncFieldAttributes.GUIDLookup = False And syncFieldAttributes.LookUpFieldName = "" Or bSyncByID Then
                            ' Decimal and Double are converted with the invariant culture, so 1.5
                            ' stays "1.5" under a culture that uses a decimal comma. Other types
                            ' go through CStr.
                            strGUID = If(TypeOf row(fieldName) Is Decimal OrElse TypeOf row(fieldName) Is Double, Convert.ToString(row(fieldName), System.Globalization.CultureInfo.InvariantCulture), CStr(row(fieldName)))
                            ' GetValue turns the string into a SQL literal that fits the field's
                            ' type. A non-empty DBFieldDataType then wraps that literal in CAST.
                            strLookUpValue = GetValue(typConnection, field, strGUID, row, syncConfig)
                            If syncFieldAttributes.DBFieldDataType = String.Empty Then
                                sqlValues.AppendLine($"{strLookUpValue},")
                            Else
                                sqlValues.AppendLine($"CAST({strLookUpValue} AS {syncFieldAttributes.DBFieldDataType}),")
                            End If
                        Else
                            ' Lookup fields take the GUID that the sending side put in the
                            ' <field>GUID column.
                            strGUID = GetGUID(typConnection, syncFieldAttributes, row, field, fieldName)
                            ' An empty GUID means the source row had no link, and 0 is written.
                            ' This is the same unlinked value that the FilterIncludeUnlinked
                            ' conditions select.
                            If strGUID = "" Then
                                sqlValues.AppendLine(" 0,")
                            Else
                                ' For two-part keys the target table name comes from the row's
                                ' <field>Table column. It is bracket-quoted by QuoteSQLName
                                ' because it is data, not config.
                                If syncFieldAttributes.LookUpFieldName <> "" Then
                                    ' With IgnoreValidation, ISNULL writes 0 when the GUID is not
                                    ' found locally. Without it, the subquery yields NULL for an
                                    ' unknown GUID.
                                    If syncFieldAttributes.IgnoreValidation Then
                                        sqlValues.AppendLine("ISNULL( ( SELECT ID FROM " & QuoteSQLName(row(field.Name & "Table")) & " WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),0),")
                                    Else
                                        sqlValues.AppendLine("( SELECT ID FROM " & QuoteSQLName(row(field.Name & "Table")) & " WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),")
                                    End If
                                Else
                                    If syncFieldAttributes.IgnoreValidation Then
                                        sqlValues.AppendLine("ISNULL( ( SELECT ID FROM [" & syncFieldAttributes.GUIDLookupTable & "] WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),0),")
                                    Else
                                        sqlValues.AppendLine(" ( SELECT ID FROM [" & syncFieldAttributes.GUIDLookupTable & "] WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),")
                                    End If
                                End If
                            End If
                        End If
                    End If
                ElseIf syncFieldAttributes.LastSync Then
                    sqlColumns.Append("[" & fieldName & "],")
                    sqlValues.AppendLine(" SYSDATETIMEOFFSET(),")
                End If
            Next

            ' UpdateDateTimeOffset closes both lists without a comma. The source row's timestamp
            ' is copied, so the next upsert's age comparison works against it.
            sqlColumns.AppendLine("UpdateDateTimeOffset")
            sqlValues.AppendLine(QuoteSQLLiteral(row("UpdateDateTimeOffset")))

            sql.AppendLine(sqlColumns.ToString() & ")")
            sql.AppendLine(sqlValues.ToString() & ")")
            If bSyncByID Then
                sql.AppendLine("SET IDENTITY_INSERT [" & syncConfig.TableName & "] OFF ")
            End If

            Return sql.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the SET list for GetSQL_Update. The lookup rules are the same as in GetInsertSQL, but
    ''' SyncKey and LastSync fields are never overwritten from the source. Each assignment ends with
    ''' a comma, and the fixed UpdateDateTimeOffset assignment closes the list.
    ''' </summary>
    Private Function GetUpdateSQL(typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal row As DataRow, syncConfig As cls_SyncConfig, bSyncByID As Boolean) As String
        Try
            Dim sql As New System.Text.StringBuilder
            For Each theClassField As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim fieldName As String = theClassField.Name
                If theClassField.FieldAttributes.DBFieldName <> String.Empty Then
                    fieldName = theClassField.FieldAttributes.DBFieldName
                End If

                Dim syncFieldAttributes As cls_Sync.Field = theClassField.FieldAttributes
                ' AndAlso binds tighter than OrElse, so this reads Sync OrElse (bSyncByID AndAlso
                ' DBFieldName = "ID"). In ID mode the ID column is matched by DBFieldName, not by
                ' the property name used in GetInsertSQL.
                If (syncFieldAttributes IsNot Nothing AndAlso (syncFieldAttributes.Sync OrElse bSyncByID AndAlso syncFieldAttributes.DBFieldName = "ID")) And Not syncFieldAttributes.SyncKey And Not syncFieldAttributes.LastSync Then
                    If row(fieldName) Is DBNull.Value Then
                        sql.Append("[" & fieldName & "]" & " = NULL,")
                    Else
                        Dim strGUID As String = String.Empty
                        Dim strLookUpValue As String = String.Empty
                        ' Same path choice as in GetInsertSQL: fields without a lookup, and every
                        ' field in ID mode, go through GetValue.
                        If syncFieldAttributes.GUIDLookup = False And syncFieldAttributes.LookUpFieldName = "" Or bSyncByID Then
                            strGUID = If(TypeOf row(fieldName) Is Decimal OrElse TypeOf row(fieldName) Is Double, Convert.ToString(row(fieldName), System.Globalization.CultureInfo.InvariantCulture), CStr(row(fieldName)))
                            strLookUpValue = GetValue(typConnection, theClassField, strGUID, row, syncConfig)
                            If syncFieldAttributes.DBFieldDataType = String.Empty Then
                                sql.AppendLine($"[{fieldName}] = {strLookUpValue},")
                            Else
                                sql.AppendLine($"[{fieldName}] = CAST({strLookUpValue} AS {syncFieldAttributes.DBFieldDataType}),")
                            End If
                        Else
                            ' Lookup fields read <field>GUID from the row, and an empty value is
                            ' written as 0.
                            strGUID = GetGUID(typConnection, syncFieldAttributes, row, theClassField, fieldName)
                            If strGUID = "" Then
                                sql.AppendLine($"[{fieldName}] = 0 ,")
                            Else
                                If syncFieldAttributes.LookUpFieldName <> "" Then
                                    ' With IgnoreValidation, ISNULL turns an unknown GUID into 0;
                                    ' otherwise the column is set to the subquery's NULL.
                                    If syncFieldAttributes.IgnoreValidation Then
                                        sql.AppendLine("[" & fieldName & "] = ISNULL(( SELECT ID FROM " & QuoteSQLName(row(theClassField.Name & "Table")) & " WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),0),")
                                    Else
                                        sql.AppendLine("[" & fieldName & "] = ( SELECT ID FROM " & QuoteSQLName(row(theClassField.Name & "Table")) & " WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),")
                                    End If
                                Else
                                    If syncFieldAttributes.IgnoreValidation Then
                                        sql.AppendLine("[" & fieldName & "] = ISNULL(( SELECT ID FROM [" & syncFieldAttributes.GUIDLookupTable & "] WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),0),")
                                    Else
                                        sql.AppendLine("[" & fieldName & "] = ( SELECT ID FROM [" & syncFieldAttributes.GUIDLookupTable & "] WHERE GUID = " & QuoteSQLLiteral(strGUID) & "),")
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    ' LastSync fields that are also Sync are stamped with the target server's time
                    ' on every update.
                    If syncFieldAttributes.LastSync And syncFieldAttributes.Sync Then
                        sql.AppendLine($"[{fieldName}] = SYSDATETIMEOFFSET(),")
                    End If
                End If
            Next
            ' The source timestamp becomes the stored one. That keeps the UPDATE's age comparison
            ' consistent for later syncs of the same row.
            sql.AppendLine("UpdateDateTimeOffset = " & QuoteSQLLiteral(row("UpdateDateTimeOffset")))
            Return sql.ToString()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Wraps a value in single quotes and doubles any quote inside it. Example: O'Brien becomes
    ''' 'O''Brien'.
    ''' </summary>
    Private Shared Function QuoteSQLLiteral(value As Object) As String
        Dim strValue As String = "" & value
        Return "'" & strValue.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it. Example: a]b becomes
    ''' [a]]b].
    ''' </summary>
    Private Shared Function QuoteSQLName(value As Object) As String
        Dim strValue As String = "" & value
        Return "[" & strValue.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Get the foreign key guid to be sent to the remote DB
    ''' </summary>
    Private Function GetGUID(typConnection As LANTAVIA.Interfaces.IConnectionVars, fieldAtt As cls_Sync.Field, ByVal row As DataRow, classField As cls_Sync.ClassField, fieldName As String) As String
        ' Two-part keys read <classField.Name>GUID; other lookups read the trimmed fieldName plus
        ' GUID. Both branches of the PARAM test read the same column, matching the name
        ' GetSelectDataset gives in both its subquery and join forms. A DBNull value becomes "",
        ' which callers write as 0.
        Dim strGUID As String = ""
        Try
            If fieldAtt.LookUpFieldName <> "" Then
                strGUID = row(classField.Name & "GUID").ToString()
            Else
                If fieldAtt.GUIDLookupTable.ToUpper.StartsWith("PARAM") Then
                    strGUID = row(fieldName.Trim() & "GUID").ToString()
                Else
                    strGUID = row(fieldName.Trim() & "GUID").ToString()
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strGUID
    End Function

    ''' <summary>
    ''' Turns one field value into SQL literal text according to classField.FieldType. If an
    ''' exception is caught, the empty string is returned after reporting.
    ''' </summary>
    Private Function GetValue(typConnection As LANTAVIA.Interfaces.IConnectionVars, classField As cls_Sync.ClassField, dbValue As String, ByVal row As DataRow, syncconfig As cls_SyncConfig) As String
        Dim strValue As String = ""
        Try
            Select Case classField.FieldType
                Case GetType(Int64), GetType(Integer), GetType(Double), GetType(Boolean), GetType(Decimal)
                    Dim dblValue As Double
                    ' A value that parses as an invariant-culture number is emitted unquoted, so
                    ' "12.5" stays 12.5. A Boolean value, "True" from CStr, fails the parse and
                    ' goes through Str2SQL.
                    If Double.TryParse(dbValue, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, dblValue) Then
                        strValue = dbValue
                    Else
                        strValue = typConnection.dbcConnector.Str2SQL(dbValue)
                    End If
                Case GetType(String), GetType(Guid), GetType(LANTAVIA.Enums.YesNoType)
                    ' Binary columns are read from row(classField.Name) as Base64, not from
                    ' dbValue, and emitted as a hex literal. Bytes 01 and AB give "01-AB" from
                    ' BitConverter, and "0x01AB" once the dashes are removed.
                    If classField.FieldAttributes.DBFieldDataType = "VARBINARY(MAX)" Then
                        Dim bytes As Byte() = Convert.FromBase64String(row(classField.Name))
                        Dim stream As New System.IO.MemoryStream(bytes)
                        strValue = "0x" & BitConverter.ToString(bytes).Replace("-", "")
                    Else
                        strValue = typConnection.dbcConnector.Str2SQL(dbValue)
                    End If
                Case GetType(DateTime), GetType(Nullable(Of DateTime)), GetType(System.DateTimeOffset)
                    Dim dte As DateTime
                    ' Dates are parsed with the current culture first and with the invariant
                    ' culture only if that fails, before Date2SQL formats them.
                    If DateTime.TryParse(dbValue, System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dte) = False Then
                        If DateTime.TryParse(dbValue, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dte) = False Then
                            System.Diagnostics.Debugger.Break()
                        End If
                    End If
                    strValue = typConnection.dbcConnector.Date2SQL(dte)
                Case GetType(System.Drawing.Image)
                    ' Images travel as Base64 and are written as hex binary literals in the same
                    ' way.
                    Dim bytes As Byte() = Convert.FromBase64String(row(classField.Name))
                    Dim stream As New System.IO.MemoryStream(bytes)
                    strValue = "0x" & BitConverter.ToString(bytes).Replace("-", "")
                Case Else
                    ' Enum values go through Val, which reads the leading number, so "3" gives 3
                    ' and an empty string gives 0. Any other type is only written to the console,
                    ' and the empty string is returned.
                    If classField.FieldType.BaseType = GetType([Enum]) Then
                        strValue = Val(dbValue)
                    Else
                        System.Console.WriteLine($"{classField.Name} type undefined")
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strValue
    End Function
    ''' <summary>
    ''' Runs one upsert per row of the first table and returns one SyncResult per row in row order,
    ''' each carrying the executed SQL. A row that fails is recorded and the loop carries on with
    ''' the next row.
    ''' </summary>
    Public Function SyncUpdate(typConnection As LANTAVIA.Interfaces.IConnectionVars, dsData As DataSet, syncConfig As cls_SyncConfig, bSyncByID As Boolean) As List(Of cls_Sync.SyncResult) Implements ISyncConfigMethod.SyncUpdate
        Try
            Dim syncResults As New List(Of cls_Sync.SyncResult)
            For Each row As DataRow In dsData.Tables(0).Rows()
                Dim syncResult As New cls_Sync.SyncResult
                ' Every row needs a parsable GUID column, even in ID mode. A row without one
                ' throws out of the loop into the outer Catch, and the call then returns Nothing.
                syncResult.GUID = New Guid(row("GUID").ToString())
                Dim sql As String = GetSQL_Update(typConnection, row, syncConfig, bSyncByID)
                Try
                    syncResult.SQL = sql
                    ' The connector's error is cleared before each row, so an error left over from
                    ' the previous row is not blamed on this one.
                    typConnection.dbcConnector.ClearErrorException()
                    syncResult.IsSuccessful = typConnection.dbcConnector.ExecSQL(sql)
                    ' ExecSQL's result alone is not trusted: a pending error exception marks the
                    ' row as failed, with table, warehouse and database added to ExtraInfo.
                    If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                        typConnection.dbcConnector.GetErrorException.Data("ExtraInfo") &= $"Table being synced was: {syncConfig.FullClassName}, for warehouse: {syncConfig.WarehouseCode} in database: {typConnection.dbcConnector.DatabaseName}"
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        syncResult.IsSuccessful = False
                        syncResult.Message = typConnection.dbcConnector.GetErrorException().ToString()
                        syncResults.Add(syncResult)
                    End If
                Catch ex As Exception
                    syncResult.IsSuccessful = False
                    syncResult.Message = ex.ToString()
                    syncResults.Add(syncResult)
                End Try
                ' The error paths above have already added the result, so it is added here only
                ' when it is not yet in the list.
                If Not syncResults.Contains(syncResult) Then syncResults.Add(syncResult)

            Next
            Return syncResults
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the table's column names from SYS.COLUMNS and requires every name in SyncColumns to be
    ''' present, ignoring case. Each missing name gets its own message line. If the table does not
    ''' exist, OBJECT_ID is NULL, no columns come back, and every SyncColumn is reported missing.
    ''' </summary>
    Public Function CheckSQLColumnsExists(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) As cls_Sync.SyncResult Implements ISyncConfigMethod.CheckSQLColumnsExists
        Try
            Dim syncResult As New cls_Sync.SyncResult()
            Dim checkSQL As New System.Text.StringBuilder()
            syncResult.IsSuccessful = True
            ' A blank TableName fails early, since OBJECT_ID could not find the table.
            If syncConfig.TableName = String.Empty Then
                syncResult.Message = syncConfig.AssemblyName & " : Table Name is blank, therefore column names cannot be verified"
                syncResult.IsSuccessful = False
                Return syncResult
            End If

            checkSQL.AppendLine("SELECT")
            checkSQL.AppendLine("NAME")
            checkSQL.AppendLine("FROM")
            checkSQL.AppendLine("SYS.COLUMNS")
            checkSQL.AppendLine("WHERE")
            checkSQL.AppendLine("OBJECT_ID = OBJECT_ID('" + syncConfig.TableName + "')")
            Dim sql As String = checkSQL.ToString()
            Dim colList As List(Of String) = (From row In typConnection.dbcConnector.GetDataTable(sql)
                                              Select row.Field(Of String)("Name")).ToList

            ' Except returns distinct values, so a missing column listed twice in SyncColumns is
            ' reported once.
            Dim columnsNotFound As List(Of String) = syncConfig.SyncColumns.Except(colList, StringComparer.OrdinalIgnoreCase).ToList()
            If columnsNotFound.Count > 0 Then
                For Each strColumn As String In columnsNotFound
                    syncResult.Message &= $"DB table : {syncConfig.TableName} does not have a column named : {strColumn}" & ControlChars.NewLine
                Next
                syncResult.IsSuccessful = False
            End If

            Return syncResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Public Sub UpdateLastGetSyncGUID(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastGetSyncGUID
        Try
            ' Stores the GUID resume marker in the SyncConfig row whose ClassName equals
            ' FullClassName.
            Dim strSql = "UPDATE SyncConfig SET LastGetSyncGUID = '" & syncConfig.LastGetSyncGUID.ToString() & "' WHERE ClassName = '" & syncConfig.FullClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub UpdateLastGetSyncID(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastGetSyncID
        Try
            ' Stores the ID resume marker. The number is written unquoted, as the column compares
            ' against IDs.
            Dim strSql = "UPDATE SyncConfig SET LastGetSyncID = " & syncConfig.LastGetSyncID & " WHERE ClassName = '" & syncConfig.FullClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub UpdateSyncRequestDateTime(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig)
        Try
            ' One batch updates the request time in SyncConfig, matched on FullClassName, and in
            ' SyncLogStatus, matched on the short ClassName.
            Dim strSql = "UPDATE SyncConfig SET SyncRequestDateTime = '" & syncConfig.SyncRequestDateTime.ToString(formatDateTimeOffset) & "' WHERE ClassName = '" & syncConfig.FullClassName & "'"
            strSql &= ControlChars.NewLine & "UPDATE SyncLogStatus SET SyncRequestDateTime = '" & syncConfig.SyncRequestDateTime.ToString(formatDateTimeOffset) & "' WHERE ClassName = '" & syncConfig.ClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateLastGetSyncDateTime(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastGetSyncDateTime
        Try
            ' Stores the last read sync time in the seconds-precision format. GetSelectDataset
            ' compares against this value, adding one second.
            Dim strSql As String = "UPDATE SyncConfig SET LastGetSyncDateTime = '" & syncConfig.LastGetSyncDateTime.ToString(formatDateTimeOffset) & "' WHERE ClassName = '" & syncConfig.FullClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateLastPostSyncGUID(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastPostSyncGUID
        Try
            ' The sending-side counterparts of the Get markers, stored in the same SyncConfig row.
            Dim strSql As String = "UPDATE SyncConfig SET LastPostSyncGUID = '" & syncConfig.LastPostSyncGUID.ToString() & "' WHERE ClassName = '" & syncConfig.FullClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub UpdateLastPostSyncID(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastPostSyncID
        Try
            ' The number is written unquoted, matching the ID column it is compared with.
            Dim strSql As String = "UPDATE SyncConfig SET LastPostSyncID = " & syncConfig.LastPostSyncID.ToString() & " WHERE ClassName = '" & syncConfig.FullClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub UpdateLastPostSyncDateTime(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastPostSyncDateTime
        Try
            ' Stores the last sent sync time in the same seconds-precision format.
            Dim strSql As String = "UPDATE SyncConfig SET LastPostSyncDateTime = '" & syncConfig.LastPostSyncDateTime.ToString(formatDateTimeOffset) & "' WHERE ClassName = '" & syncConfig.FullClassName & "'"
            typConnection.dbcConnector.ExecSQL(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the version from NumField1 of the SYS_PREFERENCES/CurrentVersion Param row. It returns
    ''' 0 when DatasetIsEmpty is not False, or when there is no row.
    ''' </summary>
    Public Function GetDBVersion(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Decimal Implements ISyncConfigMethod.GetDBVersion
        Try
            Dim dbVersion As Decimal = 0
            Dim sql As String = "SELECT NumField1 FROM Param WHERE Param = 'SYS_PREFERENCES' AND Code = 'CurrentVersion'"
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sql)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = LANTAVIA.Enums.TrueFalseErrorType.False Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        dbVersion = ds.Tables(0).Rows(0)("NumField1")
                    End If
                End If
            End If
            Return dbVersion
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The result is inverted: True means the versions differ. The comparison is exact Decimal
    ''' equality, so 3.10 and 3.1 count as equal and give False.
    ''' </summary>
    Public Function IsDBVersionInValid(serverVersion As Decimal, clientVersion As Decimal) As Boolean Implements ISyncConfigMethod.IsDBVersionInValid
        Dim bDBVersionInValid As Boolean = True
        Try
            If serverVersion = clientVersion Then
                bDBVersionInValid = False
            End If
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bDBVersionInValid
    End Function

    ''' <summary>
    ''' Returns every Param row whose Param group equals the class name, with no chunking or
    ''' filtering. The data is returned without an emptiness check.
    ''' </summary>
    Public Function GetParamData(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig) As cls_Sync.SyncResult
        Try
            Dim syncResult As New cls_Sync.SyncResult()
            Dim sql As String = "SELECT * FROM Param WHERE Param = '" & syncConfig.ClassName & "'"
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sql)
            syncResult.Data = ds
            syncResult.IsSuccessful = True
            Return syncResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns a DataSet with two tables: all ParamDescHeader rows sorted by ParamName, and the
    ''' reference rows for every param from GetReferenceParams.
    ''' </summary>
    Public Function GetParamReferenceData(typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataSet
        Try
            Dim ds As New DataSet
            Dim dtHeader As DataTable = Nothing
            Dim sql As String = "SELECT * FROM ParamDescHeader ORDER BY ParamName ASC"
            dtHeader = typConnection.dbcConnector.GetDataTable(sql)
            If dtHeader Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            dtHeader.TableName = "ParamDescHeader"
            ds.Tables.Add(dtHeader)
            Dim dtDetail As DataTable = GetReferenceParams(typConnection)
            ' A copy is added, so the table object returned by GetReferenceParams is never
            ' attached to this DataSet.
            ds.Tables.Add(dtDetail.Copy())
            Return ds
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the chunk query for the Param rows of one group (Param = ClassName). Joins from
    ''' GetSQLSelectTableJoins are added only in GUID mode, and GetSQLSelectNumFieldColumnNames adds
    ''' NumField&lt;k&gt;GUID columns only in that mode, so the p&lt;k&gt; aliases exist exactly
    ''' when they are used. Only LastSyncGUID is set on the result.
    ''' </summary>
    Public Function GetParamSyncSQL(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig, chunkSize As Integer, lastSyncGUID As Guid, lastSyncID As Long, lastSyncDateTime As DateTimeOffset, Optional ByVal dteProcessStartTime As DateTimeOffset = Nothing, Optional bSyncByID As Boolean = False) As cls_Sync.SyncResult
        Try
            Dim sql As String = String.Empty
            Dim syncResult As New cls_Sync.SyncResult()
            syncResult = CheckSQLColumnsExists(typConnection, syncConfig)
            If syncResult.IsSuccessful = False Then
                Return syncResult
            End If
            Dim paramName As String = syncConfig.ClassName
            Dim dtParams As DataTable = Nothing
            Dim strNumFieldColumns As String = ""
            Dim sqlTableJoins As String = ""
            dtParams = GetReferenceParams(typConnection, paramName)
            If bSyncByID = False Then
                sqlTableJoins = GetSQLSelectTableJoins(dtParams)
            End If
            strNumFieldColumns = GetSQLSelectNumFieldColumnNames(typConnection, dtParams, syncConfig, bSyncByID)
            Dim sqlBuilder As New System.Text.StringBuilder
            sqlBuilder.AppendLine("SELECT")
            If chunkSize > 0 Then
                sqlBuilder.AppendLine("TOP (" & chunkSize.ToString() & ")")
            End If
            sqlBuilder.AppendLine(strNumFieldColumns)
            ' NumField columns are left out here because GetSQLSelectNumFieldColumnNames has
            ' already added them, with their GUID companions where applicable.
            For Each s As String In syncConfig.SyncColumns.
                Where(Function(c) Not c.StartsWith("NumField".ToUpper(), StringComparison.OrdinalIgnoreCase)).
                ToList()
                sqlBuilder.AppendLine("p." & s & ",")
            Next
            If bSyncByID Then
                sqlBuilder.AppendLine("p.ID" & ",")
            End If
            If dteProcessStartTime.Year > 1 Then
                sqlBuilder.AppendLine($"CAST('{dteProcessStartTime.ToString(formatDateTimeOffset)}' AS DateTimeOffset) AS ProcessStartTime,")
            End If
            ' Deletes the character just before the final line break, which is the trailing comma
            ' of the last column line. Example: "p.Code," followed by a newline becomes "p.Code".
            ' This requires the last appended line to end with a comma.
            sqlBuilder.Remove(sqlBuilder.Length - Environment.NewLine.Length - 1, 1)
            sqlBuilder.AppendLine("FROM Param As p")
            sqlBuilder.Append(sqlTableJoins)
            ' The group condition is always present, so every later condition starts with AND.
            sqlBuilder.AppendLine("WHERE p.Param = '" & paramName & "'")
            If lastSyncGUID <> Guid.Empty Then
                sqlBuilder.AppendLine("AND p.ID > (SELECT ID FROM Param WHERE GUID = '" & lastSyncGUID.ToString() & "')")
            End If
            If lastSyncID <> 0 Then
                sqlBuilder.AppendLine("AND p.ID > " & lastSyncID)
            End If
            If lastSyncDateTime <> Nothing Then
                ' The date condition is appended without a line break, so ORDER BY follows on the
                ' same line, separated by a space.
                sqlBuilder.AppendFormat(" AND p.UpdateDateTimeOffset >= DATEADD(s,1,CONVERT(datetimeoffset,'{0}')) ",
                                 (lastSyncDateTime.ToString(formatDateTimeOffset)))
            End If
            sqlBuilder.AppendLine("ORDER BY p.ID ASC")
            ' The trailing line break from ORDER BY is removed before the SQL is sent.
            sqlBuilder.Remove(sqlBuilder.Length - Environment.NewLine.Length, Environment.NewLine.Length)
            sql = sqlBuilder.ToString()
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sql)
            Dim lastGUID As Guid = Guid.Empty
            If ds.Tables.Count > 0 Then
                Dim dt As DataTable = ds.Tables(0)
                ' As in GetSelectDataset, only a full chunk yields a resume GUID. The GUID column
                ' must be one of the SyncColumns for this cast and for the GUID list.
                If dt.Rows.Count > 0 And dt.Rows.Count = chunkSize Then
                    ' Assuming the DataTable is not empty and contains the ID of the last row
                    lastGUID = CType(dt.Rows(dt.Rows.Count - 1)("GUID"), Guid)
                End If
                For Each dataRow As DataRow In dt.Rows
                    syncResult.SyncResultGUIDs.Add(Guid.Parse(dataRow("GUID").ToString()))
                Next
            End If
            syncResult.Data = ds
            syncResult.LastSyncGUID = lastGUID
            syncResult.IsSuccessful = True
            Return syncResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    Private Function GetReferenceParams(typConnection As LANTAVIA.Interfaces.IConnectionVars) As DataTable
        Try
            ' Passing Nothing makes the query's COALESCE fall back to ph.ParamName, which matches
            ' every header.
            Return GetReferenceParams(typConnection, Nothing)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Lists the fields of one or all Param groups that reference other data. The first half covers
    ''' fields pointing at a non-Param table: the table name comes from that Param row's Description
    ''' and the column from TextField2. The second half covers fields pointing at another Param
    ''' group, using that group's ParamName with no column. UNION ALL keeps both, and ORDER BY sorts
    ''' the combined rows.
    ''' </summary>
    Public Function GetReferenceParams(typConnection As LANTAVIA.Interfaces.IConnectionVars, paramName As String) As DataTable
        Try
            Dim sql As String = ""
            Dim sqlBuilder As New System.Text.StringBuilder
            ' The name becomes a quoted literal, or the keyword NULL when absent, so the WHERE
            ' clause below works for both cases.
            If paramName IsNot Nothing Then
                paramName = "'" & paramName & "'"
            Else
                paramName = "NULL"
            End If
            sqlBuilder.AppendLine("SELECT")
            sqlBuilder.AppendLine("ph.ID,")
            sqlBuilder.AppendLine("ph.ParamName,")
            sqlBuilder.AppendLine("ph.Description,")
            sqlBuilder.AppendLine("pf.FieldType,")
            sqlBuilder.AppendLine("pf.FieldCounter,")
            sqlBuilder.AppendLine("pf.RefParamID,")
            sqlBuilder.AppendLine("pf.RefNonParamID,")
            sqlBuilder.AppendLine("rt.Description As TableName,")
            sqlBuilder.AppendLine("rt.TextField2 AS ColumnName")
            sqlBuilder.AppendLine("FROM ParamDescHeader As ph")
            sqlBuilder.AppendLine("INNER JOIN ParamDescField AS pf")
            sqlBuilder.AppendLine("ON ph.ID = pf.ParamDescHeaderID")
            sqlBuilder.AppendLine("INNER JOIN Param AS rt")
            sqlBuilder.AppendLine("ON pf.RefNonParamID = rt.ID")
            ' COALESCE(NULL, ph.ParamName) compares ParamName with itself, which selects every
            ' header when no name is given.
            sqlBuilder.AppendLine("WHERE ph.ParamName = COALESCE(" & paramName & ", ph.ParamName)")
            sqlBuilder.AppendLine("AND pf.RefNonParamID > 0")
            sqlBuilder.AppendLine("UNION ALL")
            sqlBuilder.AppendLine("SELECT")
            sqlBuilder.AppendLine("ph.ID,")
            sqlBuilder.AppendLine("ph.ParamName,")
            sqlBuilder.AppendLine("ph.Description,")
            sqlBuilder.AppendLine("pf.FieldType,")
            sqlBuilder.AppendLine("pf.FieldCounter,")
            sqlBuilder.AppendLine("pf.RefParamID,")
            sqlBuilder.AppendLine("pf.RefNonParamID,")
            sqlBuilder.AppendLine("pdh.ParamName As TableName,")
            sqlBuilder.AppendLine("NULL AS ColumnName")
            sqlBuilder.AppendLine("FROM ParamDescHeader As ph")
            sqlBuilder.AppendLine("INNER JOIN ParamDescField AS pf")
            sqlBuilder.AppendLine("ON ph.ID = pf.ParamDescHeaderID")
            sqlBuilder.AppendLine("INNER JOIN ParamDescHeader AS pdh")
            sqlBuilder.AppendLine("ON pf.RefParamID = pdh.ID")
            sqlBuilder.AppendLine("WHERE ph.ParamName = COALESCE(" & paramName & ", ph.ParamName)")
            sqlBuilder.AppendLine("AND pf.RefParamID > 0")
            sqlBuilder.AppendLine("ORDER BY ParamName")
            sql = sqlBuilder.ToString()
            Dim ds As DataTable = typConnection.dbcConnector.GetDataTable(sql)
            If ds Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
            ' The name identifies this table inside the DataSet that GetParamReferenceData
            ' returns.
            ds.TableName = "ParamForeignKeys"
            Return ds
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' With n SyncColumns that start with NumField, this emits p.NumField1 to p.NumFieldn in order.
    ''' In GUID mode, each counter that has a reference row also gets its p&lt;k&gt;.GUID as text
    ''' named NumField&lt;k&gt;GUID. Example: n = 3 and a reference only for counter 2 gives
    ''' p.NumField1, p.NumField2, NumField2GUID, p.NumField3.
    ''' </summary>
    Private Function GetSQLSelectNumFieldColumnNames(typConnection As LANTAVIA.Interfaces.IConnectionVars, params As DataTable, syncConfig As cls_SyncConfig, bSyncByID As Boolean) As String
        Dim intUpperBound As Integer
        Try
            Dim sb As New System.Text.StringBuilder
            intUpperBound = syncConfig.SyncColumns.Where(Function(s) s.StartsWith("NumField".ToUpper(), StringComparison.OrdinalIgnoreCase)).ToList().Count
            For intFieldCounter = 1 To intUpperBound
                ' The reference row is found by FieldCounter, the same number
                ' GetSQLSelectTableJoins uses to name the p<k> alias.
                Dim dr As DataRow = params.AsEnumerable().Where(Function(p) CInt(p("FieldCounter")) = intFieldCounter).FirstOrDefault()
                If dr IsNot Nothing And Not bSyncByID Then
                    sb.AppendLine($"p.NumField{intFieldCounter.ToString()},")
                    sb.AppendLine($"CAST(p{intFieldCounter.ToString()}.GUID AS VARCHAR(100)) AS NumField{intFieldCounter.ToString()}GUID,")
                Else
                    sb.AppendLine($"p.NumField{intFieldCounter.ToString()},")
                End If
            Next
            Return sb.ToString().TrimEnd(vbCrLf)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Gives each reference row a LEFT JOIN aliased p&lt;FieldCounter&gt; on p.NumField&lt;k&gt; =
    ''' p&lt;k&gt;.ID. Fields that reference another Param group join PARAM instead of a named
    ''' table. Example: counter 2 with a Param reference gives LEFT JOIN [PARAM] AS p2 ON
    ''' p.NumField2 = p2.ID.
    ''' </summary>
    Private Function GetSQLSelectTableJoins(dtParams As DataTable) As String
        Dim strTableJoins As String
        Dim dr As DataRow
        Try
            strTableJoins = String.Empty
            For Each dr In dtParams.Rows
                Dim intFieldCounter As Integer = CInt(dr.Item("FieldCounter"))
                Dim strTableName As String = dr.Item("Tablename").ToString()
                ' A positive RefNonParamId marks the first half of GetReferenceParams' union,
                ' where TableName holds a real table name. Rows from the second half hold a Param
                ' group name there, which is why PARAM is joined for them.
                If CLng(dr.Item("RefNonParamId")) > 0 Then
                    strTableJoins &= "LEFT JOIN " & "[" & strTableName & "]" & " AS p" & intFieldCounter.ToString() &
                        " ON p.NumField" & intFieldCounter.ToString() & " = p" & intFieldCounter.ToString() & ".ID " & ControlChars.NewLine
                Else
                    strTableName = "PARAM"
                    strTableJoins &= "LEFT JOIN " & "[" & strTableName & "]" & " AS p" & intFieldCounter.ToString() &
                        " ON p.NumField" & intFieldCounter.ToString() & " = p" & intFieldCounter.ToString() & ".ID " & ControlChars.NewLine
                End If
            Next
            Return strTableJoins
        Catch ex As Exception
            _gchlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' GetDataToSync with the process start time before bSyncByID (the order cls_ParamSync uses).
    ''' </summary>
    Public Function GetDataToSync(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig, chunkSize As Integer, lastSyncGUID As Guid, lastSyncID As Long, syncFilters As List(Of cls_Sync.SyncFilter), lastSyncDateTime As DateTimeOffset, dteProcessStartTime As DateTimeOffset, bSyncByID As Boolean) As cls_Sync.SyncResult Implements ISyncConfigMethod.GetDataToSync
        ' Forwards to the first overload with the last two arguments swapped back, so validation
        ' and dispatch are the same for both argument orders.
        Return GetDataToSync(typConnection, syncConfig, chunkSize, lastSyncGUID, lastSyncID, syncFilters, lastSyncDateTime, bSyncByID, dteProcessStartTime)
    End Function

    ''' <summary>
    ''' The update of one row; the referenced parameters are not needed here.
    ''' </summary>
    Public Function GetSQL_Update(typConnection As LANTAVIA.Interfaces.IConnectionVars, params As DataTable, ByVal row As DataRow, syncConfig As cls_SyncConfig, bSyncByID As Boolean) As String Implements ISyncConfigMethod.GetSQL_Update
        ' Forwards to the four-argument overload, so both interface signatures produce the same
        ' SQL.
        Return GetSQL_Update(typConnection, row, syncConfig, bSyncByID)
    End Function
End Class
