' Stand-in for SQL Server and the MS Access engine on SQLite (Mono.Data.Sqlite): not a database server.
' A command runs a T-SQL batch: it splits it into statements (SqlRewrites), keeps DECLAREd
' variables, table variables (as temporary tables) and cursors, follows IF [NOT] EXISTS .. ELSE,
' WHILE and BEGIN .. END, raises RAISERROR's errors, runs ALTER VIEW as DROP and CREATE, and hands each statement, rewritten, to SQLite. Result sets come back as DataTables through a DataTableReader. A CREATE FUNCTION or
' CREATE PROCEDURE batch keeps its text in the database: a function is put in place of its calls,
' a procedure's statements run on EXEC with its arguments bound. A CREATE TABLE gets triggers
' that store its bit columns as SQL Server does; an INSERT without a column list gets the
' table's columns but its identity.
Imports System.Text.RegularExpressions

Public Class StandInCommand
    Inherits DbCommand

    Private _conConnection As StandInConnection
    Private _trnTransaction As StandInTransaction
    Private ReadOnly _cmdParameters As New SqliteCommand()
    Private _sCommandText As String = ""

    Public Sub New(ByVal sCommandText As String, ByVal conConnection As StandInConnection)
        _sCommandText = sCommandText
        _conConnection = conConnection
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return _sCommandText
        End Get
        Set(value As String)
            _sCommandText = If(value, "")
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer = 30
    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _conConnection
        End Get
        Set(value As DbConnection)
            _conConnection = CType(value, StandInConnection)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _trnTransaction
        End Get
        Set(value As DbTransaction)
            _trnTransaction = CType(value, StandInTransaction)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return _cmdParameters.Parameters
        End Get
    End Property

    Public Overrides Sub Cancel()
    End Sub

    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return New SqliteParameter()
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Run().RecordsAffected
    End Function

    Public Overrides Function ExecuteScalar() As Object
        For Each dtResult As DataTable In Run().Tables
            If dtResult.Rows.Count > 0 AndAlso dtResult.Columns.Count > 0 Then Return dtResult.Rows(0)(0)
            Return Nothing
        Next
        Return Nothing
    End Function

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        Dim typResult As BatchResult = Run()
        If typResult.Tables.Count = 0 Then typResult.Tables.Add(New DataTable())
        ' The rows are read already, so the connection may close now.
        If (behavior And CommandBehavior.CloseConnection) <> 0 Then _conConnection.Close()
        Return New DataTableReader(typResult.Tables.ToArray())
    End Function

#Region "Batch"

    Private Class BatchResult
        Public ReadOnly Tables As New List(Of DataTable)
        Public RecordsAffected As Integer = 0
    End Class

    Private Class BatchState
        Public Masked As SqlRewrites.MaskedSql
        Public Units As List(Of String)
        Public Position As Integer
        Public ReadOnly Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Public Result As New BatchResult
        Public IsSingle As Boolean
        ''' <summary>False in a procedure's body: only its own parameters and variables are bound there.</summary>
        Public UsesCommandParameters As Boolean = True
        ''' <summary>Each table variable's temporary table.</summary>
        Public ReadOnly TableVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Each cursor's SELECT, and once open its rows still to fetch.</summary>
        Public ReadOnly Cursors As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly CursorRows As New Dictionary(Of String, Queue(Of DataRow))(StringComparer.OrdinalIgnoreCase)
        Public FetchStatus As Integer = -1
    End Class

    ''' <summary>Runs the batch; any failure leaves as a DbException.</summary>
    Private Function Run() As BatchResult
        If _conConnection Is Nothing OrElse _conConnection.State <> ConnectionState.Open Then
            Throw New StandInException("The connection is not open.")
        End If
        Try
            Dim sText As String = _sCommandText
            If CommandType = CommandType.StoredProcedure Then sText = "EXEC " & sText
            Dim typState As New BatchState
            typState.Masked = SqlRewrites.Mask(sText)
            Dim sRoutine As String = ""
            Dim rtnCreated As SqlRewrites.Routine = SqlRewrites.ParseCreateRoutine(typState.Masked, sRoutine)
            If rtnCreated IsNot Nothing Then
                CreateRoutine(sRoutine, rtnCreated)
                Return typState.Result
            End If
            typState.Units = SqlRewrites.SplitStatements(typState.Masked.Text)
            typState.IsSingle = typState.Units.Count = 1
            Try
                Do While typState.Position < typState.Units.Count
                    RunUnit(typState, True)
                Loop
            Finally
                DropTableVariables(typState)
            End Try
            Return typState.Result
        Catch ex As DbException
            Throw
        Catch ex As Exception
            Throw New StandInException(ex.Message, ex)
        End Try
    End Function

    ''' <summary>Runs (or, when bExecute is False, skips) the unit at Position: a statement, an IF with its ELSE, or a BEGIN .. END block.</summary>
    Private Sub RunUnit(ByVal typState As BatchState, ByVal bExecute As Boolean)
        Dim sUnit As String = typState.Units(typState.Position)
        Dim sWord As String = Regex.Match(sUnit, "^[@\w]+").Value.ToUpperInvariant()
        typState.Position += 1

        Select Case sWord
            Case "BEGIN"
                If Regex.IsMatch(sUnit, "^BEGIN\s+TRAN", RegexOptions.IgnoreCase) Then
                    If bExecute Then RunStatement(typState, sUnit)
                    Exit Select
                End If
                Do While typState.Position < typState.Units.Count AndAlso Not typState.Units(typState.Position).Equals("END", StringComparison.OrdinalIgnoreCase)
                    RunUnit(typState, bExecute)
                Loop
                typState.Position += 1
            Case "IF"
                Dim bCondition As Boolean = False
                If bExecute Then bCondition = Convert.ToInt64(Evaluate(typState, "CASE WHEN " & sUnit.Substring(2) & " THEN 1 ELSE 0 END")) = 1
                If typState.Position < typState.Units.Count Then RunUnit(typState, bExecute AndAlso bCondition)
                If typState.Position < typState.Units.Count AndAlso typState.Units(typState.Position).Equals("ELSE", StringComparison.OrdinalIgnoreCase) Then
                    typState.Position += 1
                    If typState.Position < typState.Units.Count Then RunUnit(typState, bExecute AndAlso Not bCondition)
                End If
            Case "WHILE"
                ' The unit after the condition runs again while the condition holds.
                Dim iBody As Integer = typState.Position
                Do
                    typState.Position = iBody
                    Dim bCondition As Boolean = bExecute AndAlso Convert.ToInt64(Evaluate(typState, "CASE WHEN " & sUnit.Substring(5) & " THEN 1 ELSE 0 END")) = 1
                    If typState.Position < typState.Units.Count Then RunUnit(typState, bCondition)
                    If Not bCondition Then Exit Do
                Loop
            Case "OPEN"
                If Not bExecute Then Exit Select
                Dim sCursor As String = sUnit.Substring(4).Trim()
                typState.CursorRows(sCursor) = New Queue(Of DataRow)(RunStatement(typState, typState.Cursors(sCursor), False).Rows.Cast(Of DataRow))
            Case "FETCH"
                If Not bExecute Then Exit Select
                Dim mtcFetch As Match = Regex.Match(sUnit, "^FETCH\s+(?:NEXT\s+)?FROM\s+(\w+)\s+INTO\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim queRows As Queue(Of DataRow) = typState.CursorRows(mtcFetch.Groups(1).Value)
                typState.FetchStatus = If(queRows.Count > 0, 0, -1)
                If queRows.Count = 0 Then Exit Select
                Dim drwFetched As DataRow = queRows.Dequeue()
                Dim lstInto As List(Of String) = SqlRewrites.SplitList(mtcFetch.Groups(2).Value)
                For i As Integer = 0 To lstInto.Count - 1
                    typState.Variables(lstInto(i).Trim()) = drwFetched(i)
                Next
            Case "CLOSE", "DEALLOCATE"
                If bExecute Then typState.CursorRows.Remove(Regex.Replace(sUnit, "^\w+\s+", "").Trim())
            Case "DECLARE"
                If Not bExecute Then Exit Select
                Dim mtcTable As Match = Regex.Match(sUnit, "^DECLARE\s+(@\w+)\s+(?:AS\s+)?TABLE\s*(\(.*\))\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim mtcCursor As Match = Regex.Match(sUnit, "^DECLARE\s+(\w+)\s+CURSOR\b.*?\bFOR\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If mtcTable.Success Then
                    ' A table variable is a temporary table of this connection, dropped when the batch ends.
                    typState.TableVariables(mtcTable.Groups(1).Value) = "[StandIn_" & Guid.NewGuid().ToString("N") & "]"
                    RunStatement(typState, "CREATE TEMP TABLE " & typState.TableVariables(mtcTable.Groups(1).Value) & " " & mtcTable.Groups(2).Value, False)
                    Exit Select
                ElseIf mtcCursor.Success Then
                    typState.Cursors(mtcCursor.Groups(1).Value) = mtcCursor.Groups(2).Value
                    Exit Select
                End If
                For Each mtcVar As Match In Regex.Matches(sUnit.Substring(7), "(@\w+)\s+(?:AS\s+)?\w+(?:\s*\([^)]*\))?(?:\s*=\s*([^,]+))?", RegexOptions.IgnoreCase)
                    typState.Variables(mtcVar.Groups(1).Value) = If(mtcVar.Groups(2).Success, Evaluate(typState, mtcVar.Groups(2).Value), DBNull.Value)
                Next
            Case "SET"
                If Not bExecute Then Exit Select
                Dim mtcSet As Match = Regex.Match(sUnit, "^SET\s+(@\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                ' SET NOCOUNT, IDENTITY_INSERT, ANSI_.. and other options mean nothing here.
                If mtcSet.Success Then typState.Variables(mtcSet.Groups(1).Value) = Evaluate(typState, mtcSet.Groups(2).Value)
            Case "EXEC", "EXECUTE"
                If bExecute Then RunProcedure(typState, sUnit)
            Case "RETURN"
                If bExecute Then typState.Position = typState.Units.Count
            Case "RAISERROR"
                ' RAISERROR (message, severity, state, ..): from severity 11 on an error the caller gets.
                If Not bExecute Then Exit Select
                Dim lstArgs As List(Of String) = SqlRewrites.SplitList(Regex.Replace(sUnit, "^RAISERROR\s*\((.*)\)\s*$", "$1", RegexOptions.IgnoreCase Or RegexOptions.Singleline))
                If lstArgs.Count > 1 AndAlso Convert.ToInt64(Evaluate(typState, lstArgs(1))) >= 11 Then Throw New StandInException(Convert.ToString(Evaluate(typState, lstArgs(0))))
            Case "PRINT", "ELSE", "END"
            Case Else
                If Not bExecute Then Exit Select
                Dim mtcAssign As Match = Regex.Match(sUnit, "^SELECT\s+(@\w+)\s*=\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                Dim mtcAlterView As Match = Regex.Match(sUnit, "^ALTER\s+VIEW\s+(\S+)\s+AS\b", RegexOptions.IgnoreCase)
                Dim mtcNumbering As Match = Regex.Match(sUnit, "^UPDATE\s+(\S+)\s+SET\s+(@\w+)\s*=\s*(\x02\d+\x02|\w+)\s*=(.*?)(\bWHERE\b.*)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
                If mtcAssign.Success Then
                    ' SELECT @var = expression FROM ..: the last row's value.
                    Dim dtValue As DataTable = RunStatement(typState, "SELECT " & mtcAssign.Groups(2).Value, False)
                    If dtValue IsNot Nothing AndAlso dtValue.Rows.Count > 0 Then typState.Variables(mtcAssign.Groups(1).Value) = dtValue.Rows(dtValue.Rows.Count - 1)(0)
                ElseIf mtcAlterView.Success Then
                    ' ALTER VIEW v AS ..: SQLite only drops and creates a view.
                    RunStatement(typState, "DROP VIEW IF EXISTS " & mtcAlterView.Groups(1).Value)
                    RunStatement(typState, "CREATE VIEW " & mtcAlterView.Groups(1).Value & " AS " & sUnit.Substring(mtcAlterView.Length))
                ElseIf mtcNumbering.Success Then
                    ' UPDATE t SET @v = c = expression [WHERE w]: row by row, c takes the expression with
                    ' @v as the row before left it, and @v takes c.
                    Dim sTable As String = mtcNumbering.Groups(1).Value
                    For Each drwRow As DataRow In RunStatement(typState, "SELECT rowid FROM " & sTable & " " & mtcNumbering.Groups(5).Value & " ORDER BY rowid", False).Rows
                        typState.Variables("@StandIn_RowID") = drwRow(0)
                        RunStatement(typState, "UPDATE " & sTable & " SET " & mtcNumbering.Groups(3).Value & " = " & mtcNumbering.Groups(4).Value & " WHERE rowid = @StandIn_RowID")
                        typState.Variables(mtcNumbering.Groups(2).Value) = Evaluate(typState, mtcNumbering.Groups(3).Value & " FROM " & sTable & " WHERE rowid = @StandIn_RowID")
                    Next
                Else
                    RunStatement(typState, sUnit)
                End If
        End Select
    End Sub

    ''' <summary>Keeps a function or procedure of the schema, as written, in the database (StandIn_Routine) and in the connection.</summary>
    Private Sub CreateRoutine(ByVal sName As String, ByVal rtnCreated As SqlRewrites.Routine)
        Using cmdSqlite As SqliteCommand = InnerCommand("CREATE TABLE IF NOT EXISTS [StandIn_Routine] ([Name] TEXT PRIMARY KEY COLLATE NOCASE, [Type] TEXT, [Definition] TEXT); " &
                                                        "INSERT OR REPLACE INTO [StandIn_Routine] ([Name], [Type], [Definition]) VALUES (@Name, @Type, @Definition)")
            cmdSqlite.Parameters.Add(New SqliteParameter("@Name", sName))
            ' The type as SQL Server's catalog (sys.objects) names it.
            cmdSqlite.Parameters.Add(New SqliteParameter("@Type", {"FN", "IF", "P"}(rtnCreated.Kind)))
            cmdSqlite.Parameters.Add(New SqliteParameter("@Definition", _sCommandText))
            cmdSqlite.ExecuteNonQuery()
        End Using
        _conConnection.Functions(sName) = rtnCreated
    End Sub

    ''' <summary>An SQLite command on the SQLite connection that commands run on, in the current transaction.</summary>
    Private Function InnerCommand(ByVal sSQL As String) As SqliteCommand
        Dim cmdSqlite As New SqliteCommand(sSQL, _conConnection.InnerConnection)
        Dim trnCurrent As StandInTransaction = If(_trnTransaction, _conConnection.CurrentTransaction)
        If trnCurrent IsNot Nothing AndAlso trnCurrent.InnerTransaction IsNot Nothing Then cmdSqlite.Transaction = trnCurrent.InnerTransaction
        Return cmdSqlite
    End Function

    ''' <summary>
    ''' INSERT INTO t SELECT/VALUES .. without a column list: SQL Server fills the columns after t's
    ''' identity column, SQLite every column; the statement gets the list of t's other columns.
    ''' </summary>
    Private Function InsertColumnList(ByVal sUnit As String, ByVal mskSQL As SqlRewrites.MaskedSql) As String
        Dim mtcInsert As Match = Regex.Match(sUnit, "^\s*INSERT\s+(?:INTO\s+)?(\x02\d+\x02|\[[^\]]+\]|\w+)\s*(?=SELECT\b|VALUES\b|\(\s*SELECT\b)", RegexOptions.IgnoreCase)
        If Not mtcInsert.Success Then Return sUnit
        Dim lstColumns As New List(Of String)
        Dim bIdentity As Boolean = False
        Using cmdColumns As SqliteCommand = InnerCommand("SELECT [name], [pk] = 1 AND EXISTS (SELECT 1 FROM sqlite_master WHERE [name] = @Table COLLATE NOCASE AND instr(upper([sql]), 'AUTOINCREMENT') > 0) " &
                                                         "FROM pragma_table_info(@Table) ORDER BY [cid]")
            cmdColumns.Parameters.Add(New SqliteParameter("@Table", SqlRewrites.PlainName(mtcInsert.Groups(1).Value, mskSQL)))
            Using rdrColumns As SqliteDataReader = cmdColumns.ExecuteReader()
                Do While rdrColumns.Read()
                    If Convert.ToInt64(rdrColumns.GetValue(1)) = 1 Then bIdentity = True Else lstColumns.Add(SqlRewrites.NameMark(mskSQL, rdrColumns.GetString(0)))
                Loop
            End Using
        End Using
        If Not bIdentity Then Return sUnit
        Return sUnit.Substring(0, mtcInsert.Length) & " (" & String.Join(", ", lstColumns) & ") " & sUnit.Substring(mtcInsert.Length)
    End Function

    ''' <summary>
    ''' EXEC name [@parameter =] value [OUTPUT], ..: runs the procedure's statements with its
    ''' parameters bound (by position or by name; a parameter not given takes its default, else
    ''' NULL); its result sets join the batch's. An OUTPUT argument (a variable, or a parameter of
    ''' this command) gets the parameter's last value.
    ''' </summary>
    Private Sub RunProcedure(ByVal typState As BatchState, ByVal sUnit As String)
        Dim mtcExec As Match = Regex.Match(sUnit, "^EXEC(?:UTE)?\s+(?:(@\w+)\s*=\s*)?(?:dbo\s*\.\s*)?(\x02\d+\x02|\w+)(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim rtnCalled As SqlRewrites.Routine = Nothing
        If Not mtcExec.Success OrElse Not _conConnection.Functions.TryGetValue(SqlRewrites.PlainName(mtcExec.Groups(2).Value, typState.Masked), rtnCalled) OrElse
           rtnCalled.Kind <> SqlRewrites.RoutineKind.Procedure Then
            Throw New StandInException("The database has no such stored procedure: " & SqlRewrites.Unmask(sUnit, typState.Masked))
        End If

        Dim typBody As New BatchState With {.Result = typState.Result, .UsesCommandParameters = False}
        Dim dicOutputs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim iPosition As Integer = 0
        For Each sArgument As String In SqlRewrites.SplitList(mtcExec.Groups(3).Value)
            Dim mtcArgument As Match = Regex.Match(sArgument, "^\s*(?:(@\w+)\s*=\s*)?(.*?)\s*(\bOUT(?:PUT)?\b)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim sParameter As String = If(mtcArgument.Groups(1).Success, mtcArgument.Groups(1).Value, If(iPosition < rtnCalled.Parameters.Count, rtnCalled.Parameters(iPosition), ""))
            iPosition += 1
            If sParameter = "" Then Throw New StandInException("Too many arguments for the procedure: " & SqlRewrites.Unmask(sUnit, typState.Masked))
            typBody.Variables(sParameter) = Evaluate(typState, mtcArgument.Groups(2).Value)
            If mtcArgument.Groups(3).Success Then dicOutputs(sParameter) = mtcArgument.Groups(2).Value.Trim()
        Next
        For i As Integer = 0 To rtnCalled.Parameters.Count - 1
            If Not typBody.Variables.ContainsKey(rtnCalled.Parameters(i)) Then
                typBody.Variables(rtnCalled.Parameters(i)) = DBNull.Value
                If rtnCalled.Defaults(i) IsNot Nothing Then
                    Dim typDefault As New BatchState With {.UsesCommandParameters = False, .Masked = SqlRewrites.Mask(rtnCalled.Defaults(i))}
                    typBody.Variables(rtnCalled.Parameters(i)) = Evaluate(typDefault, typDefault.Masked.Text)
                End If
            End If
        Next

        typBody.Masked = SqlRewrites.Mask(rtnCalled.Body)
        typBody.Units = SqlRewrites.SplitStatements(typBody.Masked.Text)
        Try
            Do While typBody.Position < typBody.Units.Count
                RunUnit(typBody, True)
            Loop
        Finally
            DropTableVariables(typBody)
        End Try

        For Each kvpOutput As KeyValuePair(Of String, String) In dicOutputs
            typState.Variables(kvpOutput.Value) = typBody.Variables(kvpOutput.Key)
            If _cmdParameters.Parameters.Contains(kvpOutput.Value) Then _cmdParameters.Parameters(kvpOutput.Value).Value = typBody.Variables(kvpOutput.Key)
        Next
    End Sub

    ''' <summary>A table function's column names: those of its SELECT run with no rows.</summary>
    Private Function TableFunctionColumns(ByVal rtnFunction As SqlRewrites.Routine) As List(Of String)
        If rtnFunction.Columns IsNot Nothing Then Return rtnFunction.Columns
        Dim typEmpty As New BatchState With {.UsesCommandParameters = False}
        typEmpty.Masked = SqlRewrites.Mask("SELECT * FROM (" & rtnFunction.Body & ") AS StandIn_Rows WHERE 0 = 1")
        For Each sParameter As String In rtnFunction.Parameters
            typEmpty.Variables(sParameter) = DBNull.Value
        Next
        Dim dtEmpty As DataTable = RunStatement(typEmpty, typEmpty.Masked.Text, False)
        rtnFunction.Columns = dtEmpty.Columns.Cast(Of DataColumn).Select(Function(dcColumn) dcColumn.ColumnName).ToList()
        Return rtnFunction.Columns
    End Function

    Private Function Evaluate(ByVal typState As BatchState, ByVal sExpression As String) As Object
        Dim dtValue As DataTable = RunStatement(typState, "SELECT " & sExpression, False)
        If dtValue Is Nothing OrElse dtValue.Rows.Count = 0 Then Return DBNull.Value
        Return dtValue.Rows(0)(0)
    End Function

    Private Sub DropTableVariables(ByVal typState As BatchState)
        For Each sTable As String In typState.TableVariables.Values
            Using cmdDrop As New SqliteCommand("DROP TABLE IF EXISTS temp." & sTable, _conConnection.InnerConnection)
                cmdDrop.ExecuteNonQuery()
            End Using
        Next
        typState.TableVariables.Clear()
    End Sub

    ''' <summary>Rewrites and runs one masked statement; its rows are added to the result when bKeep.</summary>
    Private Function RunStatement(ByVal typState As BatchState, ByVal sUnit As String, Optional ByVal bKeep As Boolean = True) As DataTable
        If RunInsertOutput(typState, sUnit) Then Return Nothing
        sUnit = SqlRewrites.InlineApplySubqueries(sUnit, typState.Masked)
        ' A table variable names its temporary table; @@FETCH_STATUS is the last FETCH's.
        For Each kvpTable As KeyValuePair(Of String, String) In typState.TableVariables
            sUnit = Regex.Replace(sUnit, Regex.Escape(kvpTable.Key) & "\b", kvpTable.Value, RegexOptions.IgnoreCase)
        Next
        sUnit = Regex.Replace(sUnit, "@@FETCH_STATUS\b", typState.FetchStatus.ToString(), RegexOptions.IgnoreCase)
        sUnit = SqlRewrites.InlineFunctions(sUnit, typState.Masked, _conConnection.Functions, AddressOf TableFunctionColumns)
        sUnit = InsertColumnList(sUnit, typState.Masked)
        Dim sSQL As String = SqlRewrites.Unmask(SqlRewrites.RewriteStatement(sUnit, typState.Masked), typState.Masked)
        Dim dtResult As DataTable = Nothing

        Using cmdSqlite As SqliteCommand = InnerCommand(sSQL)
            cmdSqlite.CommandTimeout = CommandTimeout
            For Each prmCaller As SqliteParameter In _cmdParameters.Parameters
                If Not typState.UsesCommandParameters Then Exit For
                If typState.IsSingle OrElse String.IsNullOrEmpty(prmCaller.ParameterName) OrElse sSQL.IndexOf(prmCaller.ParameterName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    cmdSqlite.Parameters.Add(CType(CType(prmCaller, ICloneable).Clone(), SqliteParameter))
                End If
            Next
            For Each mtcVar As Match In Regex.Matches(sUnit, "(?<!@)@\w+")
                If typState.Variables.ContainsKey(mtcVar.Value) AndAlso Not cmdSqlite.Parameters.Contains(mtcVar.Value) Then
                    cmdSqlite.Parameters.Add(New SqliteParameter(mtcVar.Value, typState.Variables(mtcVar.Value)))
                End If
            Next

            Using rdrResult As SqliteDataReader = cmdSqlite.ExecuteReader()
                If rdrResult.FieldCount > 0 Then
                    dtResult = ReadTable(rdrResult)
                    If bKeep Then typState.Result.Tables.Add(dtResult)
                ElseIf rdrResult.RecordsAffected > 0 AndAlso Regex.IsMatch(sUnit, "^(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then
                    typState.Result.RecordsAffected += rdrResult.RecordsAffected
                End If
            End Using
            If Regex.IsMatch(sUnit, "^CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then AddBitTriggers(cmdSqlite, sSQL)
        End Using

        If dtResult IsNot Nothing Then KeepBitColumns(dtResult, sUnit, typState.Masked)
        Return dtResult
    End Function

    ''' <summary>
    ''' INSERT INTO t [(columns)] OUTPUT INSERTED.c, .. INTO @table [(columns)] SELECT/VALUES ..
    ''' (SQLite has no OUTPUT): the INSERT runs without it, then the rows it added, those past t's
    ''' last rowid before it, give @table their values. False, and nothing run, for any other statement.
    ''' </summary>
    Private Function RunInsertOutput(ByVal typState As BatchState, ByVal sUnit As String) As Boolean
        Dim mtcOutput As Match = Regex.Match(sUnit, "^(\s*INSERT\s+(?:INTO\s+)?(\x02\d+\x02|\w+)\s*(?:\([^()]*\))?\s*)OUTPUT\s+(.*?)\s+INTO\s+(@\w+)\s*(\([^()]*\))?\s*(?=SELECT\b|VALUES\b|\()",
                                             RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not mtcOutput.Success Then Return False
        Dim sTable As String = mtcOutput.Groups(2).Value
        typState.Variables("@StandIn_LastRowID") = Evaluate(typState, "IFNULL(MAX(rowid), 0) FROM " & sTable)
        RunStatement(typState, mtcOutput.Groups(1).Value & sUnit.Substring(mtcOutput.Length))
        RunStatement(typState, "INSERT INTO " & mtcOutput.Groups(4).Value & " " & mtcOutput.Groups(5).Value & " SELECT " & mtcOutput.Groups(3).Value &
                               " FROM " & sTable & " AS INSERTED WHERE INSERTED.rowid > @StandIn_LastRowID", False)
        Return True
    End Function

    ''' <summary>
    ''' ISNULL(c, 0) AS name of a bit column c keeps its type in SQL Server (code compares it with
    ''' True); SQLite gives a number: the result's column name becomes Boolean again.
    ''' </summary>
    Private Sub KeepBitColumns(ByVal dtResult As DataTable, ByVal sUnit As String, ByVal mskSQL As SqlRewrites.MaskedSql)
        For Each mtcIsNull As Match In Regex.Matches(sUnit, "\bISNULL\s*\(\s*(?:(?:\x02\d+\x02|\w+)\s*\.\s*)?(\x02\d+\x02|\w+)\s*,\s*0\s*\)\s*AS\s+(\x02\d+\x02|\w+)", RegexOptions.IgnoreCase)
            Dim sName As String = SqlRewrites.PlainName(mtcIsNull.Groups(2).Value, mskSQL)
            If Not dtResult.Columns.Contains(sName) OrElse dtResult.Columns(sName).DataType Is GetType(Boolean) Then Continue For
            ' A bit column of that name in a table the statement names.
            Using cmdBit As SqliteCommand = InnerCommand("SELECT COUNT(*) FROM sqlite_master AS [M] JOIN pragma_table_info([M].[name]) AS [C] WHERE [M].[type] = 'table' " &
                                                         "AND [C].[name] = @Column COLLATE NOCASE AND [C].[type] = 'bit' COLLATE NOCASE AND instr(lower(@Statement), lower([M].[name])) > 0")
                cmdBit.Parameters.Add(New SqliteParameter("@Column", SqlRewrites.PlainName(mtcIsNull.Groups(1).Value, mskSQL)))
                cmdBit.Parameters.Add(New SqliteParameter("@Statement", SqlRewrites.Unmask(sUnit, mskSQL)))
                If Convert.ToInt64(cmdBit.ExecuteScalar()) = 0 Then Continue For
            End Using
            Dim dcNumber As DataColumn = dtResult.Columns(sName)
            Dim dcBit As DataColumn = dtResult.Columns.Add(sName & "_StandIn", GetType(Boolean))
            For Each drwRow As DataRow In dtResult.Rows
                If drwRow(dcNumber) IsNot DBNull.Value Then drwRow(dcBit) = Convert.ToInt64(drwRow(dcNumber)) <> 0
            Next
            Dim iOrdinal As Integer = dcNumber.Ordinal
            dtResult.Columns.Remove(dcNumber)
            dcBit.ColumnName = sName
            dcBit.SetOrdinal(iOrdinal)
            dtResult.AcceptChanges()
        Next
    End Sub

    ''' <summary>
    ''' SQL Server's bit column stores 1 for any value but 0 and NULL (code writes CInt(True), -1);
    ''' each bit column of the table sCreateTable creates gets triggers that set such a value to 1
    ''' after INSERT and UPDATE.
    ''' </summary>
    Private Shared Sub AddBitTriggers(ByVal cmdSqlite As SqliteCommand, ByVal sCreateTable As String)
        Dim mtcTable As Match = Regex.Match(sCreateTable, "^\s*CREATE\s+TABLE\s+(?:IF\s+NOT\s+EXISTS\s+)?(?:\[([^\]]+)\]|""([^""]+)""|([^\s(]+))", RegexOptions.IgnoreCase)
        If Not mtcTable.Success Then Exit Sub
        Dim sTable As String = mtcTable.Groups(1).Value & mtcTable.Groups(2).Value & mtcTable.Groups(3).Value
        Dim lstColumns As New List(Of String)
        cmdSqlite.Parameters.Clear()
        cmdSqlite.CommandText = "SELECT [name] FROM pragma_table_info(@Table) WHERE [type] = 'bit' COLLATE NOCASE"
        cmdSqlite.Parameters.Add(New SqliteParameter("@Table", sTable))
        Using rdrColumns As SqliteDataReader = cmdSqlite.ExecuteReader()
            Do While rdrColumns.Read()
                lstColumns.Add(rdrColumns.GetString(0))
            Loop
        End Using
        cmdSqlite.Parameters.Clear()
        For Each sColumn As String In lstColumns
            For Each sEvent As String In {"INSERT", "UPDATE OF [" & sColumn & "]"}
                cmdSqlite.CommandText = "CREATE TRIGGER IF NOT EXISTS [StandIn_Bit_" & sTable & "_" & sColumn & "_" & sEvent.Substring(0, 6) & "] " &
                                        "AFTER " & sEvent & " ON [" & sTable & "] WHEN NEW.[" & sColumn & "] NOT IN (0, 1) " &
                                        "BEGIN UPDATE [" & sTable & "] SET [" & sColumn & "] = 1 WHERE rowid = NEW.rowid; END"
                cmdSqlite.ExecuteNonQuery()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads a result set into a DataTable without key constraints; repeated names get 1, 2, ..
    ''' (as SqlClient's adapters do); a column without declared type takes the type of its values.
    ''' </summary>
    Private Shared Function ReadTable(ByVal rdrResult As SqliteDataReader) As DataTable
        Dim dtResult As New DataTable("Table")
        Dim lstRows As New List(Of Object())
        Do While rdrResult.Read()
            Dim oValues(rdrResult.FieldCount - 1) As Object
            For i As Integer = 0 To rdrResult.FieldCount - 1
                Try
                    oValues(i) = rdrResult.GetValue(i)
                Catch ex As FormatException
                    ' A text the declared type cannot read (a date in another form) stays text.
                    oValues(i) = rdrResult.GetString(i)
                End Try
            Next
            lstRows.Add(oValues)
        Loop

        For iColumn As Integer = 0 To rdrResult.FieldCount - 1
            Dim i As Integer = iColumn
            Dim sName As String = rdrResult.GetName(i)
            If sName = "" Then sName = "Column" & (i + 1)
            Dim sUnique As String = sName
            Dim iSuffix As Integer = 0
            Do While dtResult.Columns.Contains(sUnique)
                iSuffix += 1
                sUnique = sName & iSuffix
            Loop
            Dim typColumn As Type = Nothing
            For Each oValues As Object() In lstRows
                If oValues(i) Is DBNull.Value Then Continue For
                Dim typValue As Type = oValues(i).GetType()
                If typColumn Is Nothing OrElse typColumn Is typValue Then
                    typColumn = typValue
                ElseIf IsNumber(typColumn) AndAlso IsNumber(typValue) Then
                    typColumn = If(typColumn Is GetType(Decimal) OrElse typValue Is GetType(Decimal), GetType(Decimal), GetType(Double))
                Else
                    typColumn = GetType(Object)
                End If
            Next
            ' A computed column (no declared type) holding dates as text is a datetime, as in SQL Server.
            Dim bDates As Boolean = typColumn Is GetType(String) AndAlso String.IsNullOrEmpty(rdrResult.GetDataTypeName(i)) AndAlso
                                    lstRows.TrueForAll(Function(oValues) oValues(i) Is DBNull.Value OrElse SqlRewrites.IsDateText(CStr(oValues(i))))
            If bDates Then
                typColumn = GetType(DateTime)
                For Each oValues As Object() In lstRows
                    Dim dtValue As DateTime
                    If oValues(i) IsNot DBNull.Value AndAlso SqlRewrites.ToDate(oValues(i), dtValue) Then oValues(i) = dtValue
                Next
            End If
            If typColumn Is Nothing Then typColumn = rdrResult.GetFieldType(i)
            If typColumn Is Nothing OrElse typColumn Is GetType(DBNull) Then typColumn = GetType(Object)
            dtResult.Columns.Add(sUnique, typColumn)
        Next

        dtResult.BeginLoadData()
        For Each oValues As Object() In lstRows
            dtResult.Rows.Add(oValues)
        Next
        dtResult.EndLoadData()
        dtResult.AcceptChanges()
        Return dtResult
    End Function

    Private Shared Function IsNumber(ByVal typValue As Type) As Boolean
        Return typValue Is GetType(Long) OrElse typValue Is GetType(Integer) OrElse typValue Is GetType(Double) OrElse typValue Is GetType(Decimal) OrElse
               typValue Is GetType(Short) OrElse typValue Is GetType(Byte) OrElse typValue Is GetType(Single)
    End Function

#End Region

End Class
