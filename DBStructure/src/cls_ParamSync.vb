' Synchronises rows of the Param table for one parameter class by building SQL Server text.
' GetDataToSync checks the sync configuration and hands off to the configured GetSelectDataset,
' which reads a chunk of rows ordered by ID and reports the last GUID when the chunk is full.
' SyncUpdate applies a DataSet of incoming rows one at a time, running the upsert script from
' GetSQL_Update, which wraps GetUpdateSQL and GetInsertSQL in an IF EXISTS test on the ID or GUID
' key. Both builders resolve NumField references through the reference-parameter table that
' SyncUpdate loads once per batch, turning each referenced row's GUID into its local ID. The
' remaining interface members forward to a new clsSync on each call.
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports CentralHandlerLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
<cls_Sync.Table("Param", SyncType:="DBStructure.clsParamSync")>
Public Class cls_ParamSync
    Inherits cls_Param
    Implements ISyncConfigMethod

    Private _GUID As Guid

    ''' <summary>
    ''' Flagged as both synced and the sync key, so GetUpdateSQL leaves such a field out of the SET
    ''' list (the row is located by key instead) while GetInsertSQL still writes it.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, SyncKey:=True)>
    Public Overloads Property GUID() As Guid
        Get
            Return _GUID
        End Get
        Set(ByVal value As Guid)
            _GUID = value
        End Set
    End Property

    Private _VersionNo As Long

    ''' <summary>
    ''' With Sync:=False this property is left out of the SELECT, SET and INSERT lists, since each
    ''' builder only takes fields whose attribute has Sync set (or ID when syncing by ID).
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Overloads Property VersionNo() As Long
        Get
            Return _VersionNo
        End Get
        Set(ByVal value As Long)
            _VersionNo = value
        End Set
    End Property

    ''' <summary>
    ''' Entry point for reading changes: it only validates that the configuration carries class
    ''' attributes and a SyncType, then lets the configured method object build and run the query.
    ''' </summary>
    Public Function GetDataToSync(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncID As Long, ByVal syncFilters As List(Of cls_Sync.SyncFilter), ByVal lastSyncDateTime As DateTimeOffset, ByVal dteProcessStartTime As DateTimeOffset, ByVal bSyncByID As Boolean) As cls_Sync.SyncResult Implements ISyncConfigMethod.GetDataToSync

        Try
            Dim sResult As New cls_Sync.SyncResult()

            If syncConfig.FullClassName.ToUpper = "cls_FunctionGroup".ToUpper Then
                If syncConfig.SyncConfigClassAttributes Is Nothing Then
                    Console.WriteLine("No attributes")
                End If
            End If

            ' Both guards return a failed result naming the class and this method instead of
            ' throwing, so the caller receives a message rather than an exception.
            If syncConfig.SyncConfigClassAttributes Is Nothing Then
                sResult.IsSuccessful = False
                sResult.Message = syncConfig.FullClassName & " has no class attributes : " & System.Reflection.MethodBase.GetCurrentMethod().Name
                Return sResult
            End If

            If syncConfig.SyncConfigClassAttributes.SyncType Is Nothing Then
                sResult.IsSuccessful = False
                sResult.Message = syncConfig.FullClassName & " has no class attributes SyncType : " & System.Reflection.MethodBase.GetCurrentMethod().Name
                Return sResult
            End If

            ' Dispatches through SyncConfigClassMethod rather than calling this class's own
            ' GetSelectDataset, so whichever implementation the configuration holds decides the
            ' query; all arguments pass through in the same order.
            sResult = syncConfig.SyncConfigClassMethod.GetSelectDataset(typConnection, syncConfig, chunkSize,
                                                                        lastSyncGUID, lastSyncID, syncFilters, lastSyncDateTime, dteProcessStartTime, bSyncByID)
            Return sResult

        Catch ex As Exception
            ' After logging and handing the exception to the connection's handler, the function
            ' ends without assigning a result, so the caller gets the default value for the return
            ' type.
            clsCommonFunctions.DebugWriteline("ERROR : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " : " & vbNewLine & ex.Message)
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Applies incoming rows one by one and returns one result per row attempted; on an unexpected
    ''' exception outside the per-row block it reports through the handler and returns Nothing,
    ''' dropping results gathered so far.
    ''' </summary>
    Public Function SyncUpdate(ByVal typConnection As IConnectionVars, ByVal dsData As DataSet, ByVal syncConfig As cls_SyncConfig, ByVal bSyncByID As Boolean) As List(Of cls_Sync.SyncResult) Implements ISyncConfigMethod.SyncUpdate

        Try
            Dim lSyncResults As New List(Of cls_Sync.SyncResult)

            Dim clsSync As New clsSync
            ' The reference-parameter table is loaded once for the whole batch and shared by every
            ' row's SQL, since NumField columns are resolved against it.
            Dim dtReferencedParams As DataTable = clsSync.GetReferenceParams(typConnection, syncConfig.ClassName)

            'loop through rows to be synced
            For Each row As DataRow In dsData.Tables(0).Rows
                Dim syncResult As New cls_Sync.SyncResult
                ' New Guid throws on text that is not a GUID; that exception reaches the outer
                ' handler, not the per-row one.
                syncResult.GUID = New Guid(row("GUID").ToString)

                'Get SQL UPDATE query from row
                Dim strSQL As String = GetSQL_Update(typConnection, dtReferencedParams, row, syncConfig, bSyncByID)
                Try
                    syncResult.SQL = strSQL

                    ' Cleared first so an error left over from an earlier row is not read as this
                    ' row's failure.
                    typConnection.dbcConnector.ClearErrorException()
                    syncResult.IsSuccessful = typConnection.dbcConnector.ExecSQL(strSQL)

                    ' An error reported by the connector stops the batch: this row's result is
                    ' added last and later rows are never attempted, whereas a thrown exception
                    ' below only marks this row and the loop continues.
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                        syncResult.IsSuccessful = False
                        syncResult.Message = typConnection.dbcConnector.GetErrorException.ToString
                        lSyncResults.Add(syncResult)
                        Return lSyncResults
                    End If
                Catch ex As Exception
                    syncResult.IsSuccessful = False
                    syncResult.Message = ex.ToString
                End Try

                lSyncResults.Add(syncResult)
            Next

            Return lSyncResults
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Produces one upsert script: IF EXISTS (key lookup) BEGIN UPDATE table SET ... WHERE key END
    ''' ELSE, followed by the insert block. For bSyncByID False the key is GUID both in the EXISTS
    ''' test and in the UPDATE's WHERE; for True it is ID.
    ''' </summary>
    Public Function GetSQL_Update(ByVal typConnection As IConnectionVars, ByVal params As DataTable, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig, ByVal bSyncByID As Boolean) As String Implements ISyncConfigMethod.GetSQL_Update

        Dim sbSQL As New Text.StringBuilder
        Dim sCriterias As String = String.Empty

        Try
            'Create Update Query
            'Build where criteria
            If bSyncByID = True Then
                sbSQL.AppendLine("IF EXISTS (SELECT [ID] FROM ")
                sbSQL.AppendLine(syncConfig.TableName)
                sbSQL.AppendLine("WHERE ID = " & typConnection.dbcConnector.Str2SQL(row("ID")) & ")")
            Else
                sbSQL.AppendLine("IF EXISTS (SELECT [GUID] FROM ")
                sbSQL.AppendLine(syncConfig.TableName)
                sbSQL.AppendLine("WHERE GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID")) & ")")
            End If

            sbSQL.AppendLine("BEGIN ")
            sbSQL.AppendLine("UPDATE")
            sbSQL.AppendLine(syncConfig.TableName)
            sbSQL.AppendLine("SET")
            ' GetUpdateSQL returns the assignments already comma-separated with the trailing comma
            ' removed, so they go in verbatim.
            Dim sUpdateSQL As String = GetUpdateSQL(typConnection, params, row, syncConfig, bSyncByID)
            sbSQL.AppendLine(sUpdateSQL)
            sbSQL.AppendLine(" WHERE ")

            If bSyncByID = True Then
                sbSQL.AppendLine(" ID = " & typConnection.dbcConnector.Str2SQL(row("ID")))
            Else
                sbSQL.AppendLine(" GUID = " & typConnection.dbcConnector.Str2SQL(row("GUID")))
            End If

            sbSQL.AppendLine("END ")
            sbSQL.AppendLine("ELSE ")
            Dim sInsertSql As String = GetInsertSQL(typConnection, params, row, syncConfig, bSyncByID)
            sbSQL.AppendLine(sInsertSql)
            ' The insert text opens with its own BEGIN, so this END closes the ELSE branch.
            sbSQL.AppendLine("END")

            Return sbSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs SELECT [TOP (n)] fields FROM table WHERE [filters AND resume conditions AND]
    ''' Param = class name ORDER BY ID, and reports where the next chunk should resume.
    ''' </summary>
    Public Function GetSelectDataset(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncID As Long, ByVal syncFilters As List(Of cls_Sync.SyncFilter), ByVal lastSyncDate As DateTimeOffset, ByVal dteProcessStartTime As DateTimeOffset, ByVal bSyncByID As Boolean) As cls_Sync.SyncResult Implements ISyncConfigMethod.GetSelectDataset

        Try
            Dim sResult As New cls_Sync.SyncResult()

            Dim clsSync As New clsSync
            ' The column check runs before any SQL is built; its failed result is returned
            ' unchanged.
            sResult = clsSync.CheckSQLColumnsExists(typConnection, syncConfig)
            If sResult.IsSuccessful = False Then
                Return sResult
            End If

            'Create Select Query
            'Build field list
            Dim sbFieldList As New Text.StringBuilder
            Dim sbWhere As New Text.StringBuilder

            sbFieldList.AppendLine("SELECT")
            ' A chunkSize of zero or less adds no TOP clause, so every matching row is read.
            If chunkSize > 0 Then
                sbFieldList.AppendLine("TOP (" & chunkSize.ToString & ")")
            End If

            For Each classField As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim act As cls_Sync.Field = classField.FieldAttributes
                Dim sFieldname As String = classField.Name
                ' DBFieldName, when set, replaces the property name in the SELECT list and
                ' filters; the insert and update builders always use classField.Name.
                If act.DBFieldName <> String.Empty Then
                    sFieldname = act.DBFieldName
                End If

                ' When syncing by ID the ID column is selected even without Sync set, so the
                ' target can receive the same identity values.
                If (act IsNot Nothing AndAlso act.Sync = True) Or (bSyncByID = True AndAlso sFieldname = "ID") Then
                    If act.GUIDLookup = False Then
                        sbFieldList.AppendLine(sFieldname & ",")
                    Else
                        sbFieldList.AppendLine(sFieldname & ",")
                        ' Adds a second column carrying the referenced row's GUID, named after the
                        ' lookup table; for lookup table X and field XID this is XGUID = ( SELECT
                        ' GUID FROM X WHERE ID = XID ). GetInsertSQL reads that column back by the
                        ' same name.
                        sbFieldList.AppendLine(act.GUIDLookupTable.ToString.Trim & "GUID = ( SELECT GUID FROM " & act.GUIDLookupTable & " WHERE ID = " & sFieldname & " ),")
                    End If
                End If

                'Build where criteria
                If act.FilterName <> String.Empty Then
                    Dim sFilter As List(Of cls_Sync.SyncFilter) = syncFilters.Where(Function(f) f.FieldName.ToUpper = act.FilterName.ToUpper).ToList
                    If sFilter.Count = 1 Then
                        If sbWhere.Length > 0 Then : sbWhere.AppendLine("AND") : End If
                        If act.DBFieldName <> String.Empty Then
                            Select Case classField.FieldType
                                Case GetType(Int64), GetType(Int32), GetType(Double), GetType(Boolean), GetType(Decimal)
                                    If bSyncByID = True Then
                                        sbWhere.AppendLine(sFieldname & " = " & sFilter(0).Value.ToString & " ")
                                    Else
                                        ' When not syncing by ID the filter value is taken as a
                                        ' GUID and resolved to the local ID through the field's
                                        ' lookup table.
                                        sbWhere.AppendLine(sFieldname & " = ( SELECT ID FROM " & classField.FieldAttributes.GUIDLookupTable & " WHERE GUID = " & typConnection.dbcConnector.Str2SQL(sFilter(0).Value.ToString) & ")")
                                    End If
                            End Select
                        End If
                    End If
                End If
            Next

            ' Year 1 is the default DateTimeOffset, so the constant ProcessStartTime column is
            ' added only when a real start time was passed.
            If dteProcessStartTime.Year > 1 Then
                sbFieldList.AppendLine("CAST('" & dteProcessStartTime.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture) & "' AS DateTimeOffset) AS ProcessStartTime,")
            End If

            ' Each field line ends with ",", then a line break, so with a two-character NewLine
            ' the start index Length - 3 is the comma and the comma plus carriage return are
            ' removed, leaving the line feed. It relies on at least one comma-terminated line
            ' having been appended.
            sbFieldList.Remove(sbFieldList.Length - Environment.NewLine.Length - 1, Environment.NewLine.Length)

            sbFieldList.AppendLine(" FROM ")
            sbFieldList.AppendLine(syncConfig.SyncConfigClassAttributes.Name)

            'Sync from Last GUID Sync 
            If lastSyncGUID <> Guid.Empty Then
                If sbWhere.Length > 0 Then : sbWhere.AppendLine("AND") : End If
                sbWhere.AppendLine("ID > (SELECT ID FROM " & syncConfig.SyncConfigClassAttributes.Name & " WHERE GUID = '" & lastSyncGUID.ToString & "')")
            End If

            'Sync from Last ID Sync 
            If lastSyncID > 0 Then
                If sbWhere.Length > 0 Then : sbWhere.AppendLine("AND") : End If
                sbWhere.AppendLine("ID > " & lastSyncID.ToString & " ")
            End If

            'Sync from last Sync Date
            If lastSyncDate <> Nothing Then
                If sbWhere.Length > 0 Then : sbWhere.AppendLine("AND") : End If
                sbWhere.AppendFormat("[" & syncConfig.SyncConfigClassAttributes.Name & "].UpdateDateTimeOffset >= DATEADD(s,1,CONVERT(datetimeoffset,'{0}'))" & vbNewLine, lastSyncDate.ToString("yyyy-MM-dd HH:mm:ss zzz", System.Globalization.CultureInfo.InvariantCulture))
            End If

            ' The WHERE clause is always present because the Param condition is appended last; any
            ' earlier conditions are joined to it with AND.
            sbFieldList.AppendLine(" WHERE ")
            If sbWhere.Length > 0 Then
                sbFieldList.AppendLine(sbWhere.ToString)
                sbFieldList.AppendLine(" AND ")
            End If
            sbFieldList.AppendLine("Param = " & typConnection.dbcConnector.Str2SQL(syncConfig.ClassName))

            ' Ascending order makes the last row of a chunk the highest ID, which the next call's
            ' GUID condition relies on.
            sbFieldList.AppendLine("ORDER BY ID ASC")

            Dim sSQL As String = sbFieldList.ToString

            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim lastSyncGUIDChunk As Guid = Guid.Empty
            If dsData.Tables.Count > 0 Then
                Dim dt As DataTable = dsData.Tables(0)
                ' A GUID is reported only when the chunk came back full, meaning more rows may
                ' remain; with chunkSize 100, 100 rows give the 100th row's GUID and 37 rows give
                ' Guid.Empty. Without a TOP clause (chunkSize 0) the result is always Empty.
                If dt.Rows.Count > 0 And dt.Rows.Count = chunkSize Then
                    lastSyncGUIDChunk = dt.Rows(dt.Rows.Count - 1)("GUID") 'getting the last GUID to set on the result
                End If
            End If

            sResult.Data = dsData
            sResult.LastSyncGUID = lastSyncGUIDChunk
            sResult.IsSuccessful = True
            Return sResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a BEGIN-opened INSERT INTO table (fields) VALUES (...) block for GetSQL_Update's
    ''' ELSE branch; the closing END is added by the caller.
    ''' </summary>
    Private Function GetInsertSQL(ByVal typConnection As IConnectionVars, ByVal params As DataTable, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig, ByVal bSyncByID As Boolean) As String
        Dim sbSQL As New Text.StringBuilder
        Dim sbFieldList As New Text.StringBuilder
        Dim sbInsertSQL As New Text.StringBuilder

        Dim classfield As cls_Sync.ClassField, act As cls_Sync.Field

        Try
            'Create Insert into Query
            sbSQL.AppendLine("BEGIN ")
            'Handle Insert if ID should be saved. 
            If bSyncByID = True Then
                ' SQL Server rejects explicit values for an identity column unless IDENTITY_INSERT
                ' is on, so it is switched on only when the ID is copied and off again after the
                ' insert.
                sbSQL.AppendLine("SET IDENTITY_INSERT [" & syncConfig.TableName & "] ON ")
            End If

            sbSQL.AppendLine("INSERT INTO " & syncConfig.TableName)
            sbFieldList.AppendLine("(")
            sbInsertSQL.AppendLine("VALUES (")

            For Each classfield In syncConfig.SyncConfigClassFields
                act = classfield.FieldAttributes
                ' Fields taken are synced ones, plus ID when syncing by ID; LastSync fields that
                ' are not synced get the server's current time instead.
                If (act IsNot Nothing AndAlso act.Sync = True) Or (classfield.Name = "ID" And bSyncByID = True) Then
                    sbFieldList.Append(classfield.Name & ",")
                    If row.Item(classfield.Name) Is DBNull.Value Then
                        sbInsertSQL.Append("NULL,")
                    Else
                        Dim strValue As String = row.Item(classfield.Name)
                        ' For a column such as NumField3 the regex yields "3", which selects the
                        ' reference parameter whose FieldCounter is 3.
                        If classfield.Name.ToUpper.StartsWith("NumField".ToUpper) Then
                            Dim numberString = Regex.Match(classfield.Name, "\d+").Value
                            Dim r = params.AsEnumerable().Where(Function(p) CType(p("FieldCounter"), Integer) = CType(numberString, Double)).FirstOrDefault
                            ' A match is translated only when not syncing by ID; otherwise the
                            ' stored number is written as is.
                            If r IsNot Nothing And bSyncByID = False Then
                                ' The string value is converted numerically for the comparison; a
                                ' positive value means a reference is set, and its GUID is read
                                ' from the companion column, e.g. NumField3GUID, and resolved to
                                ' the local ID.
                                If strValue > 0 Then
                                    Dim strGUId As String = row.Item("NumField" & numberString & "GUID").ToString()
                                    Dim strTableName As String = ""
                                    ' A positive RefParamID means the referenced row lives in the
                                    ' PARAM table; otherwise the parameter's own TableName is
                                    ' used.
                                    If r("RefParamID") > 0 Then
                                        strTableName = "PARAM"
                                    Else
                                        strTableName = r("TableName")
                                    End If

                                    sbInsertSQL.Append(" ( SELECT ID FROM [" & strTableName & "] WHERE GUID = " & typConnection.dbcConnector.Str2SQL(strGUId) & "),")
                                Else
                                    ' Zero or negative values are written as a literal 0, not the
                                    ' original number.
                                    sbInsertSQL.Append(" 0,")
                                End If
                            Else
                                sbInsertSQL.Append(Num2SQL(row.Item(classfield.Name)) & " ,")
                            End If
                        Else
                            ' Fields of types not listed in the Select Case add neither a value
                            ' nor a comma here, although their name was already added to the field
                            ' list.
                            If act.GUIDLookup = False Then
                                Select Case classfield.FieldType
                                    Case GetType(Int64), GetType(Int32), GetType(Double), GetType(Boolean), GetType(Decimal)
                                        sbInsertSQL.Append(Num2SQL(row.Item(classfield.Name)) & ",")
                                    Case GetType(String)
                                        sbInsertSQL.Append(typConnection.dbcConnector.Str2SQL(row.Item(classfield.Name)) & ",")
                                    Case GetType(DateTime)
                                        sbInsertSQL.Append(typConnection.dbcConnector.Date2SQL(row.Item(classfield.Name)) & ",")
                                    Case GetType(Guid)
                                        sbInsertSQL.Append(typConnection.dbcConnector.Str2SQL(row.Item(classfield.Name)) & ",")
                                    Case GetType(LANTAVIA.Enums.YesNoType)
                                        sbInsertSQL.Append(typConnection.dbcConnector.Str2SQL(row.Item(classfield.Name)) & ",")
                                End Select
                            Else
                                sbInsertSQL.Append(" (SELECT ID FROM " & act.GUIDLookupTable & " WHERE GUID = " & typConnection.dbcConnector.Str2SQL(row.Item(act.GUIDLookupTable.ToString.Trim & "GUID")) & "),")
                            End If
                        End If
                    End If
                ElseIf act.LastSync = True Then
                    sbFieldList.Append(classfield.Name & ",")
                    sbInsertSQL.Append(" GetDate(),")
                End If
            Next
            ' Values are added with Append, so the last character of each list is the trailing
            ' comma removed here.
            sbFieldList.Remove(sbFieldList.Length - 1, 1)
            sbInsertSQL.Remove(sbInsertSQL.Length - 1, 1)
            sbSQL.AppendLine(sbFieldList.ToString & ")")
            sbSQL.AppendLine(sbInsertSQL.ToString & ")")

            If bSyncByID = True Then
                sbSQL.AppendLine("SET IDENTITY_INSERT [" & syncConfig.TableName & "] OFF")
            End If

            Return sbSQL.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Builds the comma-separated SET assignments for GetSQL_Update; key fields are skipped because
    ''' the row is already located by ID or GUID.
    ''' </summary>
    Private Function GetUpdateSQL(ByVal typConnection As IConnectionVars, ByVal params As DataTable, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig, ByVal bSyncByID As Boolean) As String
        Dim sbUpdateSql As New Text.StringBuilder

        Try
            'Build update field list
            For Each classField As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                Dim act As cls_Sync.Field = classField.FieldAttributes
                ' Synced key fields and LastSync fields are excluded here; LastSync fields that
                ' are synced are handled by the ElseIf branch and set to the server's current
                ' time.
                If (act IsNot Nothing AndAlso act.Sync = True) And act.SyncKey = False And act.LastSync = False Then
                    If row.Item(classField.Name) Is DBNull.Value Then
                        sbUpdateSql.AppendLine(classField.Name & " = NULL,")
                    Else
                        Dim strValue As String = row.Item(classField.Name)
                        If classField.Name.ToUpper.StartsWith("NumField".ToUpper) Then
                            Dim numberString = Regex.Match(classField.Name, "\d+").Value
                            Dim r = params.AsEnumerable().Where(Function(p) CType(p("FieldCounter"), Integer) = CType(numberString, Double)).FirstOrDefault
                            If r IsNot Nothing And bSyncByID = False Then
                                If strValue > 0 Then
                                    Dim iID As String = row.Item("NumField" & numberString & "GUID").ToString()
                                    Dim strTableName As String = ""
                                    If r("RefParamID") > 0 Then
                                        strTableName = "PARAM"
                                    Else
                                        strTableName = r("TableName")
                                    End If
                                    sbUpdateSql.AppendLine(classField.Name & " = ( SELECT ID FROM [" & strTableName & "] WHERE GUID = " & typConnection.dbcConnector.Str2SQL(iID) & "),")
                                Else
                                    sbUpdateSql.AppendLine(classField.Name & " = " & Num2SQL(row.Item(classField.Name)) & ",")
                                End If
                            Else
                                sbUpdateSql.AppendLine(classField.Name & " = " & Num2SQL(row.Item(classField.Name)) & ",")

                            End If
                        Else

                            ' Types not listed here, such as Boolean or Decimal, add no SET entry
                            ' for the field.
                            Select Case classField.FieldType
                                Case GetType(Int64), GetType(Int32), GetType(Double)
                                    sbUpdateSql.AppendLine(classField.Name & " = " & Num2SQL(row.Item(classField.Name)) & ",")
                                Case GetType(String), GetType(Guid)
                                    sbUpdateSql.AppendLine(classField.Name & " = " & typConnection.dbcConnector.Str2SQL(strValue) & ",")
                                Case GetType(DateTime)
                                    sbUpdateSql.AppendLine(classField.Name & " = " & typConnection.dbcConnector.Date2SQL(strValue) & ",")
                                Case GetType(LANTAVIA.Enums.YesNoType)
                                    sbUpdateSql.AppendLine(classField.Name & " = " & typConnection.dbcConnector.Str2SQL(strValue) & ",")
                            End Select
                        End If
                    End If
                ElseIf act.LastSync = True And act.Sync = True Then
                    sbUpdateSql.AppendLine(classField.Name & " = GetDate()" & ",")
                End If
            Next
            ' Each assignment ends with ",", then a line break; as in GetSelectDataset, the comma
            ' and the carriage return are removed and the line feed remains.
            sbUpdateSql.Remove(sbUpdateSql.Length - Environment.NewLine.Length - 1, Environment.NewLine.Length)

            Return sbUpdateSql.ToString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Formats a number for SQL with a '.' decimal separator: Double and Single use round-trip "R",
    ''' so 0.1 becomes "0.1"; anything else goes through Decimal, so Int32 42 gives "42", True gives
    ''' "1", and a string "3,5" read under a culture with a comma decimal gives "3.5". Callers check
    ''' for DBNull before calling.
    ''' </summary>
    Private Shared Function Num2SQL(ByVal value As Object) As String
        Select Case Type.GetTypeCode(value.GetType())
            Case TypeCode.Double, TypeCode.Single
                Return Convert.ToDouble(value).ToString("R", System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return Convert.ToDecimal(value, System.Globalization.CultureInfo.CurrentCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function


#Region "Members handed on to clsSync"

    ''' <summary>
    ''' Overload with a different argument order; when dteProcessStartTime is omitted it is the
    ''' default value, so GetSelectDataset adds no ProcessStartTime column.
    ''' </summary>
    Public Function GetDataToSync(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncID As Long, ByVal syncFilters As List(Of cls_Sync.SyncFilter), ByVal lastSyncDateTime As DateTimeOffset, ByVal bSyncByID As Boolean, Optional ByVal dteProcessStartTime As DateTimeOffset = Nothing) As cls_Sync.SyncResult Implements ISyncConfigMethod.GetDataToSync
        Return GetDataToSync(typConnection, syncConfig, chunkSize, lastSyncGUID, lastSyncID, syncFilters, lastSyncDateTime, dteProcessStartTime, bSyncByID)
    End Function

    ''' <summary>
    ''' The update of one row, with the parameters the class references (as SyncUpdate reads them).
    ''' </summary>
    Public Function GetSQL_Update(ByVal typConnection As IConnectionVars, ByVal row As DataRow, ByVal syncConfig As cls_SyncConfig, ByVal bSyncByID As Boolean) As String Implements ISyncConfigMethod.GetSQL_Update
        ' Fetches the reference-parameter table on every call, whereas SyncUpdate fetches it once
        ' per batch.
        Return GetSQL_Update(typConnection, New clsSync().GetReferenceParams(typConnection, syncConfig.ClassName), row, syncConfig, bSyncByID)
    End Function

    ''' <summary>
    ''' This and the members below create a fresh clsSync for each call and pass the arguments
    ''' through unchanged, so this class keeps no sync state of its own between calls.
    ''' </summary>
    Public Function GetSQL_Get2PartKeyGUID(ByVal classField As cls_Sync.ClassField, ByVal syncConfig As cls_SyncConfig, ByRef stbExtraJoins As System.Text.StringBuilder, ByVal typConnection As IConnectionVars) As String Implements ISyncConfigMethod.GetSQL_Get2PartKeyGUID
        Return New clsSync().GetSQL_Get2PartKeyGUID(classField, syncConfig, stbExtraJoins, typConnection)
    End Function

    Public Function CheckSQLColumnsExists(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) As cls_Sync.SyncResult Implements ISyncConfigMethod.CheckSQLColumnsExists
        Return New clsSync().CheckSQLColumnsExists(typConnection, syncConfig)
    End Function

    Public Function GetDBVersion(ByVal typConnection As IConnectionVars) As Decimal Implements ISyncConfigMethod.GetDBVersion
        Return New clsSync().GetDBVersion(typConnection)
    End Function

    Public Function IsDBVersionInValid(ByVal serverVersion As Decimal, ByVal clientVersion As Decimal) As Boolean Implements ISyncConfigMethod.IsDBVersionInValid
        Return New clsSync().IsDBVersionInValid(serverVersion, clientVersion)
    End Function

    ''' <summary>
    ''' The six Update* members record last get or post sync points by date, GUID or ID, entirely
    ''' through clsSync.
    ''' </summary>
    Public Sub UpdateLastGetSyncDateTime(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastGetSyncDateTime
        Call New clsSync().UpdateLastGetSyncDateTime(typConnection, syncConfig)
    End Sub

    Public Sub UpdateLastGetSyncGUID(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastGetSyncGUID
        Call New clsSync().UpdateLastGetSyncGUID(typConnection, syncConfig)
    End Sub

    Public Sub UpdateLastGetSyncID(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastGetSyncID
        Call New clsSync().UpdateLastGetSyncID(typConnection, syncConfig)
    End Sub

    Public Sub UpdateLastPostSyncDateTime(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastPostSyncDateTime
        Call New clsSync().UpdateLastPostSyncDateTime(typConnection, syncConfig)
    End Sub

    Public Sub UpdateLastPostSyncGUID(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastPostSyncGUID
        Call New clsSync().UpdateLastPostSyncGUID(typConnection, syncConfig)
    End Sub

    Public Sub UpdateLastPostSyncID(ByVal typConnection As IConnectionVars, ByVal syncConfig As cls_SyncConfig) Implements ISyncConfigMethod.UpdateLastPostSyncID
        Call New clsSync().UpdateLastPostSyncID(typConnection, syncConfig)
    End Sub

#End Region
End Class
