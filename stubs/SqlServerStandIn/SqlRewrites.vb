' Stand-in for SQL Server and the MS Access engine on SQLite (Mono.Data.Sqlite): not a database server.
' This module holds every rewrite from the project's T-SQL / Access SQL to SQLite, each small and
' named here, and nothing else: masking of literals (N'..', [dbo]., Access #dates#, date literal
' forms), splitting of batches without semicolons, and the rewrites of one statement (TOP,
' alias = expression in a select list, ISNULL, STRING_AGG, a number written before a word,
' FOR XML PATH(''), VALUES with column names, @@IDENTITY/SCOPE_IDENTITY, @@ROWCOUNT, the catalog (sys.objects, sys.columns, OBJECT_ID), DATEADD/DATEDIFF/DATEPART parts, YEAR/MONTH/DAY, Now(), RIGHT, CONVERT/CAST
' (to dates, times and DATETIMEOFFSET, DECIMAL(p, s) to text, CONVERT's styles), + beside text, DELETE without FROM, UPDATE/DELETE
' .. FROM .. JOIN, (SELECT) UNION (SELECT), CREATE TABLE identity keys, (MAX) and case-insensitive
' text; bit and datetime stay, as Mono.Data.Sqlite reads them as Boolean and DateTime). The
' functions SQLite lacks (GETDATE, DATEADD, LIKE with [..] classes, ...) are in StandInFunctions;
' the functions a schema script creates are put in place of their calls here (a table function's
' rows in a FROM, or through json_each for an APPLY).
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module SqlRewrites

    Private Const LITERAL_MARK As Char = ChrW(1)
    Private Const IDENT_MARK As Char = ChrW(2)
    Private Const RX_OPT As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant

    ''' <summary>Text stored for every date the stand-in writes (GETDATE, DATEADD, date literals), as Mono.Data.Sqlite stores DateTime parameters; sorts as text.</summary>
    Friend Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss.FFF"

    Private ReadOnly _sDateFormatsIn As String() = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm",
        "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm", "yyyyMMdd",
        "MM/dd/yyyy HH:mm:ss", "MM/dd/yyyy H:mm:ss", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "MM/dd/yyyy", "M/d/yyyy",
        "dd-MMM-yyyy HH:mm:ss", "dd-MMM-yyyy", "dd MMM yyyy HH:mm:ss", "dd MMM yyyy"}

    ''' <summary>SQL text with comments dropped and every literal / quoted name replaced by a mark, so rewrites never touch them.</summary>
    Friend Class MaskedSql
        Public Text As String
        Public ReadOnly Literals As New List(Of String)
    End Class

#Region "Dates"

    Friend Function ToDate(ByVal oValue As Object, ByRef dtResult As DateTime) As Boolean
        If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then Return False
        If TypeOf oValue Is DateTime Then dtResult = CType(oValue, DateTime) : Return True
        Dim sValue As String = Convert.ToString(oValue, CultureInfo.InvariantCulture).Trim()
        If DateTime.TryParseExact(sValue, _sDateFormatsIn, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtResult) Then Return True
        Return DateTime.TryParse(sValue, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, dtResult)
    End Function

    ''' <summary>True for text in the stored date form (or yyyy-MM-dd alone).</summary>
    Friend Function IsDateText(ByVal sValue As String) As Boolean
        Return Regex.IsMatch(sValue, "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}:\d{2}(\.\d+)?)?$")
    End Function

    Friend Function DateText(ByVal dtValue As DateTime) As String
        Return dtValue.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Date literal forms SQL Server reads but SQLite sorts apart ('yyyy-MM-ddThh:mm:ss',
    ''' 'yyyyMMdd hh:mm:ss', 'yyyyMMdd') get the stored form. An 8-digit text that is a valid date
    ''' counts as a date.
    ''' </summary>
    Private Function NormaliseDateLiteral(ByVal sContent As String) As String
        Dim dtValue As DateTime
        If Regex.IsMatch(sContent, "^((\d{4}-\d{2}-\d{2}T|\d{8} )\d{1,2}:\d{2}(:\d{2}(\.\d+)?)?|(1[89]|2\d)\d{2}(0[1-9]|1[0-2])(0[1-9]|[12]\d|3[01]))$") AndAlso ToDate(sContent, dtValue) Then
            Return DateText(dtValue)
        End If
        Return sContent
    End Function

#End Region

#Region "Masking"

    ''' <summary>Drops comments, the N of N'..' and the [dbo]. prefix; replaces '..' literals, Access #date# literals and [..]/".." names by marks.</summary>
    Friend Function Mask(ByVal sSQL As String) As MaskedSql
        Dim mskReturn As New MaskedSql
        Dim sbText As New StringBuilder
        Dim i As Integer = 0

        Do While i < sSQL.Length
            Dim c As Char = sSQL(i)
            If c = "-"c AndAlso i + 1 < sSQL.Length AndAlso sSQL(i + 1) = "-"c Then
                Do While i < sSQL.Length AndAlso sSQL(i) <> vbLf
                    i += 1
                Loop
            ElseIf c = "/"c AndAlso i + 1 < sSQL.Length AndAlso sSQL(i + 1) = "*"c Then
                Dim iEnd As Integer = sSQL.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(iEnd < 0, sSQL.Length, iEnd + 2)
                sbText.Append(" "c)
            ElseIf c = "'"c Then
                Dim sbContent As New StringBuilder
                i += 1
                Do While i < sSQL.Length
                    If sSQL(i) = "'"c Then
                        If i + 1 < sSQL.Length AndAlso sSQL(i + 1) = "'"c Then
                            sbContent.Append("'"c) : i += 2 : Continue Do
                        End If
                        Exit Do
                    End If
                    sbContent.Append(sSQL(i)) : i += 1
                Loop
                i += 1
                ' N'..' (unicode literal): SQLite text is unicode already.
                If sbText.Length > 0 AndAlso Char.ToUpperInvariant(sbText(sbText.Length - 1)) = "N"c AndAlso
                   (sbText.Length = 1 OrElse Not IsWordChar(sbText(sbText.Length - 2))) Then sbText.Length -= 1
                AppendMark(mskReturn, sbText, LITERAL_MARK, "'" & NormaliseDateLiteral(sbContent.ToString()).Replace("'", "''") & "'")
            ElseIf c = "["c OrElse c = """"c Then
                Dim cClose As Char = If(c = "["c, "]"c, """"c)
                Dim iEnd As Integer = sSQL.IndexOf(cClose, i + 1)
                If iEnd < 0 Then iEnd = sSQL.Length - 1
                Dim sName As String = sSQL.Substring(i, iEnd - i + 1)
                i = iEnd + 1
                ' [dbo]. prefix: one schema only.
                If sName.Equals("[dbo]", StringComparison.OrdinalIgnoreCase) AndAlso i < sSQL.Length AndAlso sSQL(i) = "."c Then
                    i += 1
                Else
                    AppendMark(mskReturn, sbText, IDENT_MARK, sName)
                End If
            ElseIf c = "#"c Then
                ' Access date literal #12/31/2026 10:00:00#.
                Dim mtcDate As Match = Regex.Match(sSQL.Substring(i), "^#([^#\r\n]{6,30})#")
                Dim dtValue As DateTime
                If mtcDate.Success AndAlso ToDate(mtcDate.Groups(1).Value, dtValue) Then
                    AppendMark(mskReturn, sbText, LITERAL_MARK, "'" & DateText(dtValue) & "'")
                    i += mtcDate.Length
                Else
                    sbText.Append(c) : i += 1
                End If
            Else
                sbText.Append(c) : i += 1
            End If
        Loop

        mskReturn.Text = sbText.ToString()
        Return mskReturn
    End Function

    ''' <summary>The same name (any case) or the same literal gets the same mark, so rewrites can compare them.</summary>
    Private Sub AppendMark(ByVal mskSQL As MaskedSql, ByVal sbText As StringBuilder, ByVal cMark As Char, ByVal sOriginal As String)
        Dim iIndex As Integer = mskSQL.Literals.FindIndex(Function(sKnown) String.Equals(sKnown, sOriginal, If(cMark = IDENT_MARK, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)))
        If iIndex < 0 Then
            iIndex = mskSQL.Literals.Count
            mskSQL.Literals.Add(sOriginal)
        End If
        sbText.Append(" "c).Append(cMark).Append(iIndex).Append(cMark).Append(" "c)
    End Sub

    ''' <summary>The mark of the [name] sName in mskSQL.</summary>
    Friend Function NameMark(ByVal mskSQL As MaskedSql, ByVal sName As String) As String
        Dim sbMark As New StringBuilder
        AppendMark(mskSQL, sbMark, IDENT_MARK, "[" & sName & "]")
        Return sbMark.ToString()
    End Function

    Friend Function Unmask(ByVal sText As String, ByVal mskSQL As MaskedSql) As String
        Return Regex.Replace(sText, "[\x01\x02](\d+)[\x01\x02]", Function(m) mskSQL.Literals(CInt(m.Groups(1).Value)))
    End Function

    Friend Function IsWordChar(ByVal c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
    End Function

#End Region

#Region "Batches"

    Private ReadOnly _hsStatementWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "INSERT", "UPDATE", "DELETE", "DECLARE", "IF", "EXEC", "EXECUTE", "CREATE", "DROP", "ALTER",
        "TRUNCATE", "PRINT", "COMMIT", "ROLLBACK", "WHILE", "RETURN", "OPEN", "FETCH", "CLOSE", "DEALLOCATE", "RAISERROR"}
    Private ReadOnly _hsSetOptions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "NOCOUNT", "ANSI_NULLS", "ANSI_PADDING", "ANSI_WARNINGS", "QUOTED_IDENTIFIER", "IDENTITY_INSERT",
        "XACT_ABORT", "DATEFORMAT", "TRANSACTION", "ARITHABORT", "CONCAT_NULL_YIELDS_NULL", "LANGUAGE",
        "LOCK_TIMEOUT", "ROWCOUNT", "DEADLOCK_PRIORITY", "DATEFIRST"}

    ''' <summary>Lines holding only GO end a batch of a script.</summary>
    Friend Function SplitGo(ByVal sScript As String) As String()
        Return Regex.Split(sScript, "^\s*GO\s*;?\s*$", RX_OPT Or RegexOptions.Multiline)
    End Function

    ''' <summary>
    ''' T-SQL runs several statements without semicolons; SQLite needs them apart. Splits a masked
    ''' batch before each statement word at paren depth 0 (SELECT only where it cannot continue the
    ''' statement before it); BEGIN, ELSE and END of a block stand as units of their own.
    ''' </summary>
    Friend Function SplitStatements(ByVal sText As String) As List(Of String)
        Dim lstUnits As New List(Of String)
        Dim iStart As Integer = 0
        Dim iDepth As Integer = 0
        Dim iCaseDepth As Integer = 0
        Dim sFirst As String = ""
        Dim sPrev As String = ""
        Dim bValues As Boolean = False
        Dim bSelect As Boolean = False
        Dim bSet As Boolean = False
        Dim i As Integer = 0

        Dim Flush = Sub(ByVal iEnd As Integer)
                        Dim sUnit As String = sText.Substring(iStart, iEnd - iStart).Trim()
                        If sUnit <> "" Then lstUnits.Add(sUnit)
                        iStart = iEnd
                        sFirst = "" : bValues = False : bSelect = False : bSet = False
                    End Sub

        Do While i < sText.Length
            Dim c As Char = sText(i)
            If c = "("c Then
                iDepth += 1 : i += 1 : sPrev = ""
            ElseIf c = ")"c Then
                iDepth -= 1 : i += 1 : sPrev = ""
            ElseIf c = ";"c AndAlso iDepth <= 0 Then
                Flush(i) : iStart = i + 1 : i += 1
            ElseIf (Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c) AndAlso (i = 0 OrElse Not IsWordChar(sText(i - 1))) Then
                Dim iEnd As Integer = i
                Do While iEnd < sText.Length AndAlso IsWordChar(sText(iEnd))
                    iEnd += 1
                Loop
                Dim sWord As String = sText.Substring(i, iEnd - i).ToUpperInvariant()
                If iDepth <= 0 Then
                    Dim sNext As String = NextWord(sText, iEnd)
                    Dim bBefore As Boolean = False
                    Dim bAfter As Boolean = False
                    If sWord = "CASE" Then
                        iCaseDepth += 1
                    ElseIf sWord = "END" AndAlso iCaseDepth > 0 Then
                        iCaseDepth -= 1
                    ElseIf _hsStatementWords.Contains(sWord) Then
                        bBefore = Not ((sWord = "DELETE" OrElse sWord = "UPDATE") AndAlso (sPrev = "ON" OrElse sPrev = "FOR"))
                    ElseIf sWord = "SELECT" Then
                        bBefore = Not (sPrev = "UNION" OrElse sPrev = "ALL" OrElse sPrev = "EXCEPT" OrElse sPrev = "INTERSECT" OrElse sPrev = "AS" OrElse sPrev = "FOR" OrElse
                                       sFirst = "WITH" OrElse (sFirst = "INSERT" AndAlso Not bValues AndAlso Not bSelect))
                    ElseIf sWord = "SET" Then
                        ' UPDATE t SET @v = c = ..: the UPDATE's own SET.
                        bBefore = (sNext.StartsWith("@") AndAlso Not (sFirst = "UPDATE" AndAlso Not bSet)) OrElse _hsSetOptions.Contains(sNext)
                        bSet = True
                    ElseIf sWord = "BEGIN" Then
                        bBefore = True
                        bAfter = Not (sNext = "TRAN" OrElse sNext = "TRANSACTION")
                    ElseIf (sWord = "ELSE" AndAlso iCaseDepth = 0) OrElse sWord = "END" Then
                        bBefore = True : bAfter = True
                    End If
                    If bBefore Then Flush(i)
                    If bAfter Then Flush(iEnd)
                    If sFirst = "" AndAlso Not bAfter Then sFirst = sWord
                    If sWord = "VALUES" Then bValues = True
                    If sWord = "SELECT" Then bSelect = True
                End If
                sPrev = sWord
                i = iEnd
            Else
                i += 1
            End If
        Loop
        Flush(sText.Length)

        Return lstUnits
    End Function

    Private Function NextWord(ByVal sText As String, ByVal iFrom As Integer) As String
        Dim mtcWord As Match = Regex.Match(sText.Substring(iFrom), "^\s*([@\w]+)")
        Return If(mtcWord.Success, mtcWord.Groups(1).Value.ToUpperInvariant(), "")
    End Function

#End Region

#Region "Functions and procedures of the schema"

    Friend Enum RoutineKind
        Scalar
        Table
        Procedure
    End Enum

    ''' <summary>
    ''' A function or procedure that a schema script creates: its parameters (with their defaults,
    ''' Nothing for none, and OUTPUT marks) and its body: the expression a scalar function returns,
    ''' the SELECT a table function returns, or a procedure's statements.
    ''' </summary>
    Friend Class Routine
        Public Kind As RoutineKind
        Public ReadOnly Parameters As New List(Of String)
        Public ReadOnly Defaults As New List(Of String)
        Public ReadOnly Outputs As New List(Of Boolean)
        Public Body As String
        ''' <summary>A table function's column names, read once (see InlineFunctions).</summary>
        Public Columns As List(Of String)
    End Class

    ''' <summary>
    ''' CREATE FUNCTION name (@a type, ..) RETURNS type AS BEGIN RETURN expression END,
    ''' CREATE FUNCTION name (@a type, ..) RETURNS TABLE AS RETURN [(]SELECT ..[)] or
    ''' CREATE PROC[EDURE] name [(]@a type [= default] [OUTPUT], ..[)] AS statements (a masked
    ''' batch): its name and the routine; Nothing for any other batch.
    ''' </summary>
    Friend Function ParseCreateRoutine(ByVal mskSQL As MaskedSql, ByRef sName As String) As Routine
        Dim mtcCreate As Match = Regex.Match(mskSQL.Text, "^\s*CREATE\s+(FUNCTION|PROC(?:EDURE)?)\s+(?:dbo\s*\.\s*)?(\x02\d+\x02|\w+)", RX_OPT)
        If Not mtcCreate.Success Then Return Nothing
        sName = PlainName(mtcCreate.Groups(2).Value, mskSQL)
        Dim sRest As String = mskSQL.Text.Substring(mtcCreate.Length)
        Dim rtnReturn As New Routine With {.Kind = RoutineKind.Procedure}
        Dim mtcBody As Match
        If mtcCreate.Groups(1).Value.ToUpperInvariant() = "FUNCTION" Then
            mtcBody = Regex.Match(sRest, "^\s*\((.*?)\)\s*RETURNS\s+(\w+)\s*(?:\([^)]*\))?\s*(?:WITH\s+\w+\s*)?AS\s+(?:BEGIN\s+)?RETURN\s*(.*?)\s*;?\s*(?:END\s*;?\s*)?$", RX_OPT Or RegexOptions.Singleline)
            If Not mtcBody.Success Then Return Nothing
            rtnReturn.Kind = If(mtcBody.Groups(2).Value.Equals("TABLE", StringComparison.OrdinalIgnoreCase), RoutineKind.Table, RoutineKind.Scalar)
            rtnReturn.Body = mtcBody.Groups(3).Value
            ' A table function's SELECT stands in a FROM without its brackets.
            Dim iClose As Integer
            If rtnReturn.Kind = RoutineKind.Table AndAlso rtnReturn.Body.StartsWith("(") Then
                SplitArguments(rtnReturn.Body, 1, iClose)
                If iClose = rtnReturn.Body.Length - 1 Then rtnReturn.Body = rtnReturn.Body.Substring(1, iClose - 1)
            End If
        Else
            Dim iAs As Integer = FindTopLevel(sRest, "AS", 0)
            If iAs < 0 Then Return Nothing
            mtcBody = Regex.Match(sRest.Substring(0, iAs), "^\s*\(?(.*?)\)?\s*(?:WITH\s+\w+\s*)?$", RX_OPT Or RegexOptions.Singleline)
            rtnReturn.Body = sRest.Substring(iAs + 2)
        End If
        rtnReturn.Body = Unmask(rtnReturn.Body, mskSQL)
        For Each sDeclaration As String In SplitList(mtcBody.Groups(1).Value)
            Dim mtcParameter As Match = Regex.Match(sDeclaration, "^\s*(@\w+)[^=]*?(?:=\s*(.*?))?\s*(\bOUT(?:PUT)?\b)?\s*(?:READONLY\s*)?$", RX_OPT Or RegexOptions.Singleline)
            If Not mtcParameter.Success Then Continue For
            rtnReturn.Parameters.Add(mtcParameter.Groups(1).Value)
            rtnReturn.Defaults.Add(If(mtcParameter.Groups(2).Value.Trim() <> "", Unmask(mtcParameter.Groups(2).Value, mskSQL), Nothing))
            rtnReturn.Outputs.Add(mtcParameter.Groups(3).Success)
        Next
        Return rtnReturn
    End Function

    ''' <summary>The items of a comma list at paren depth 0 (empty items left out).</summary>
    Friend Function SplitList(ByVal sText As String) As List(Of String)
        Dim lstItems As New List(Of String)
        Dim iStart As Integer = 0
        Dim iComma As Integer
        Do
            iComma = FindTopLevel(sText, ",", iStart)
            Dim sItem As String = If(iComma < 0, sText.Substring(iStart), sText.Substring(iStart, iComma - iStart))
            If sItem.Trim() <> "" Then lstItems.Add(sItem)
            iStart = iComma + 1
        Loop While iComma >= 0
        Return lstItems
    End Function

    ''' <summary>A function's body in mskSQL's marks, each parameter replaced by its argument (NULL when none is given).</summary>
    Private Function BodyWithArguments(ByVal rtnCalled As Routine, ByVal lstArgs As List(Of String), ByVal mskSQL As MaskedSql) As String
        ' The body's own literals and names join the statement's marks.
        Dim mskBody As MaskedSql = Mask(rtnCalled.Body)
        Dim sBody As String = Regex.Replace(mskBody.Text, "([\x01\x02])(\d+)[\x01\x02]",
                                            Function(m)
                                                Dim sbMark As New StringBuilder
                                                AppendMark(mskSQL, sbMark, m.Groups(1).Value(0), mskBody.Literals(CInt(m.Groups(2).Value)))
                                                Return sbMark.ToString()
                                            End Function)
        Return Regex.Replace(sBody, "@\w+",
                             Function(m)
                                 Dim iParameter As Integer = rtnCalled.Parameters.FindIndex(Function(sParameter) sParameter.Equals(m.Value, StringComparison.OrdinalIgnoreCase))
                                 If iParameter < 0 Then Return m.Value
                                 Return "(" & If(iParameter < lstArgs.Count AndAlso lstArgs(iParameter).Trim() <> "", lstArgs(iParameter), "NULL") & ")"
                             End Function)
    End Function

    ''' <summary>
    ''' Puts each call of a schema's function in a masked statement in place of its body, its
    ''' parameters standing for the call's arguments (SQLite has no such functions): a scalar
    ''' function's expression; a table function's SELECT as a table of the FROM. SQLite joins no
    ''' table that reads the row before it, so a CROSS / OUTER APPLY joins the function's rows for
    ''' that row as a JSON array through json_each, and each of its columns is read there (a
    ''' select-list item keeps the column's name); fnColumns gives the function's column names.
    ''' </summary>
    Friend Function InlineFunctions(ByVal sText As String, ByVal mskSQL As MaskedSql, ByVal dicFunctions As Dictionary(Of String, Routine), ByVal fnColumns As Func(Of Routine, List(Of String))) As String
        If dicFunctions Is Nothing OrElse dicFunctions.Count = 0 Then Return sText
        Dim rgxCall As New Regex("(?<![\w@#$.])(?:dbo\s*\.\s*)?(\x02\d+\x02|[A-Za-z_]\w*)\s*\(", RX_OPT)
        For iPass As Integer = 1 To 100
            ' The last call first, so calls in its arguments are put in place before it.
            Dim mtcCall As Match = Nothing
            Dim rtnCalled As Routine = Nothing
            For Each mtcTry As Match In rgxCall.Matches(sText)
                Dim rtnTry As Routine = Nothing
                If dicFunctions.TryGetValue(PlainName(mtcTry.Groups(1).Value, mskSQL), rtnTry) AndAlso rtnTry.Kind <> RoutineKind.Procedure Then mtcCall = mtcTry : rtnCalled = rtnTry
            Next
            If mtcCall Is Nothing Then Exit For
            Dim iClose As Integer
            Dim lstArgs As List(Of String) = SplitArguments(sText, mtcCall.Index + mtcCall.Length, iClose)
            If iClose < 0 Then Exit For
            Dim sBody As String = "(" & BodyWithArguments(rtnCalled, lstArgs, mskSQL) & ")"
            Dim sBefore As String = sText.Substring(0, mtcCall.Index)
            Dim sAfter As String = sText.Substring(iClose + 1)
            Dim mtcApply As Match = Regex.Match(sBefore, "\b(CROSS|OUTER)\s+APPLY\s*$", RX_OPT)
            Dim mtcAlias As Match = Regex.Match(sAfter, "^\s*(?:AS\s+)?(\x02\d+\x02|[A-Za-z_]\w*)", RX_OPT)
            If rtnCalled.Kind = RoutineKind.Table AndAlso mtcApply.Success AndAlso mtcAlias.Success Then
                Dim lstColumns As List(Of String) = fnColumns(rtnCalled)
                Dim sAlias As String = mtcAlias.Groups(1).Value
                Dim bOuter As Boolean = mtcApply.Groups(1).Value.Equals("OUTER", StringComparison.OrdinalIgnoreCase)
                Dim sSource As String = If(bOuter, " LEFT", "") & " JOIN json_each((SELECT json_group_array(json_array(" &
                                        String.Join(", ", lstColumns.Select(Function(sColumn) "[" & sColumn & "]")) & ")) FROM " & sBody & " AS StandIn_Rows)) AS " & sAlias & If(bOuter, " ON 1 ", " ")
                ' A mark holds its place while the names around it are rewritten.
                sText = sBefore.Substring(0, mtcApply.Index) & ChrW(3) & sAfter.Substring(mtcAlias.Length)
                ' alias.column anywhere; a column named alone within the brackets that hold the APPLY (SQL Server finds it there).
                Dim iScopeStart As Integer = sText.IndexOf(ChrW(3))
                Dim iDepth As Integer = 0
                Do While iScopeStart > 0 AndAlso Not (sText(iScopeStart - 1) = "("c AndAlso iDepth = 0)
                    iScopeStart -= 1
                    If sText(iScopeStart) = ")"c Then iDepth += 1 Else If sText(iScopeStart) = "("c Then iDepth -= 1
                Loop
                Dim iScopeEnd As Integer
                SplitArguments(sText, iScopeStart, iScopeEnd)
                If iScopeEnd < 0 Then iScopeEnd = sText.Length
                Dim rgxColumn As New Regex("(?<![\w@#$.])(?:(\x02\d+\x02|[A-Za-z_]\w*)\s*\.\s*)?(?<!\bAS\s+)(\x02\d+\x02|[A-Za-z_]\w*)(?!\s*[.(])", RX_OPT)
                Dim fnColumn = Function(m As Match) As Integer
                                   If m.Groups(1).Success AndAlso Not PlainName(m.Groups(1).Value, mskSQL).Equals(PlainName(sAlias, mskSQL), StringComparison.OrdinalIgnoreCase) Then Return -1
                                   Return lstColumns.FindIndex(Function(sColumn) sColumn.Equals(PlainName(m.Groups(2).Value, mskSQL), StringComparison.OrdinalIgnoreCase))
                               End Function
                Dim sScope As String = sText.Substring(iScopeStart, iScopeEnd - iScopeStart)
                ' A select-list item that is such a column alone keeps its name.
                Dim iSelect As Integer = FindTopLevel(sScope, "SELECT", 0)
                Dim iFrom As Integer = If(iSelect < 0, -1, FindTopLevel(sScope, "FROM", iSelect))
                If iFrom > 0 Then
                    Dim lstItems As List(Of String) = SplitList(sScope.Substring(iSelect + 6, iFrom - iSelect - 6))
                    For i As Integer = 0 To lstItems.Count - 1
                        Dim mtcItem As Match = rgxColumn.Match(lstItems(i))
                        If mtcItem.Success AndAlso mtcItem.Value.Trim() = lstItems(i).Trim() AndAlso fnColumn(mtcItem) >= 0 Then
                            Dim sbName As New StringBuilder
                            AppendMark(mskSQL, sbName, IDENT_MARK, "[" & lstColumns(fnColumn(mtcItem)) & "]")
                            lstItems(i) &= " AS " & sbName.ToString()
                        End If
                    Next
                    sScope = sScope.Substring(0, iSelect + 6) & " " & String.Join(",", lstItems) & " " & sScope.Substring(iFrom)
                End If
                sScope = rgxColumn.Replace(sScope, Function(m) If(fnColumn(m) < 0, m.Value, " json_extract(" & sAlias & ".value, '$[" & fnColumn(m) & "]') "))
                sText = (sText.Substring(0, iScopeStart) & sScope & sText.Substring(iScopeEnd)).Replace(ChrW(3), sSource)
            Else
                sText = sBefore & sBody & sAfter
            End If
        Next
        Return sText
    End Function

    ''' <summary>A name as written in a masked statement (plain, or a [bracketed] mark), without brackets.</summary>
    Friend Function PlainName(ByVal sToken As String, ByVal mskSQL As MaskedSql) As String
        Return Unmask(sToken, mskSQL).Trim().Trim("["c, "]"c, """"c)
    End Function

    ''' <summary>
    ''' CROSS / OUTER APPLY (SELECT ..) AS alias: each such subquery stands as a table function of
    ''' no parameters, its columns the names of its select list, which InlineFunctions puts in place.
    ''' </summary>
    Friend Function InlineApplySubqueries(ByVal sText As String, ByVal mskSQL As MaskedSql) As String
        Dim dicSubqueries As New Dictionary(Of String, Routine)(StringComparer.OrdinalIgnoreCase)
        Dim rgxApply As New Regex("\b(?:CROSS|OUTER)\s+APPLY\s*(\()\s*SELECT\s+(?:TOP\s*(?:\(\s*\d+\s*\)|\d+)\s+)?", RX_OPT)
        Dim mtcApply As Match = rgxApply.Match(sText)
        Do While mtcApply.Success
            Dim iOpen As Integer = mtcApply.Groups(1).Index
            Dim iClose As Integer
            SplitArguments(sText, iOpen + 1, iClose)
            If iClose < 0 Then Exit Do
            Dim sSubquery As String = sText.Substring(iOpen + 1, iClose - iOpen - 1)
            Dim iList As Integer = mtcApply.Index + mtcApply.Length - iOpen - 1
            Dim iFrom As Integer = FindTopLevel(sSubquery, "FROM", iList)
            If iFrom < 0 Then Exit Do
            Dim sName As String = "StandIn_Apply" & dicSubqueries.Count
            ' An item's name: its alias, or the column it names.
            Dim lstColumns As List(Of String) = SplitList(sSubquery.Substring(iList, iFrom - iList)).
                Select(Function(sItem) PlainName(Regex.Match(sItem, "(\x02\d+\x02|\w+)\s*$").Value, mskSQL)).ToList()
            dicSubqueries(sName) = New Routine With {.Kind = RoutineKind.Table, .Body = Unmask(sSubquery, mskSQL), .Columns = lstColumns}
            sText = sText.Substring(0, iOpen) & sName & "()" & sText.Substring(iClose + 1)
            mtcApply = rgxApply.Match(sText)
        Loop
        Return InlineFunctions(sText, mskSQL, dicSubqueries, Function(rtnSubquery) rtnSubquery.Columns)
    End Function

#End Region

#Region "Rewrites of one statement"

    ''' <summary>Rewrites one masked statement from T-SQL / Access SQL to SQLite.</summary>
    Friend Function RewriteStatement(ByVal sText As String, ByVal mskSQL As MaskedSql) As String
        ' dbo. prefix (the bracketed [dbo]. went in Mask).
        sText = Regex.Replace(sText, "\bdbo\s*\.\s*", "", RX_OPT)
        ' A number written straight before a word (433and): SQL Server reads them apart, SQLite does not.
        sText = Regex.Replace(sText, "(?<![\w@#$.\x01\x02])(\d+(?:\.\d+)?)(?![eE][+-]?\d)(?=[A-Za-z_])", "$1 ")
        ' information_schema.columns: the tables' columns as SQL Server lists them (type name, length of n/var/char).
        sText = Regex.Replace(sText, "\binformation_schema\s*\.\s*columns\b",
                              "(SELECT [M].[name] COLLATE NOCASE AS table_name, [C].[name] COLLATE NOCASE AS column_name, " &
                              "lower(trim(substr([C].[type], 1, instr([C].[type] || '(', '(') - 1))) COLLATE NOCASE AS data_type, " &
                              "CASE WHEN instr([C].[type], '(') > 0 THEN CAST(substr([C].[type], instr([C].[type], '(') + 1) AS INTEGER) END AS character_maximum_length " &
                              "FROM sqlite_master AS [M] JOIN pragma_table_info([M].[name]) AS [C] WHERE [M].[type] = 'table') AS columns", RX_OPT)
        ' SQL Server's catalog: sys.objects (tables U, views V and the schema's routines, their object_id
        ' being their name), sys.columns, and OBJECT_ID(name) of an object that exists.
        Dim sObjects As String = "(SELECT [name], [name] AS object_id, CASE [type] WHEN 'table' THEN 'U' ELSE 'V' END AS type FROM sqlite_master WHERE [type] IN ('table', 'view') " &
                                 "UNION ALL SELECT [Name], [Name], [Type] FROM [StandIn_Routine])"
        sText = Regex.Replace(sText, "\bsys\s*\.\s*objects\b", sObjects & " AS objects", RX_OPT)
        sText = Regex.Replace(sText, "\bsys\s*\.\s*columns\b", "(SELECT [C].[name] COLLATE NOCASE AS name, [M].[name] COLLATE NOCASE AS object_id FROM sqlite_master AS [M] JOIN pragma_table_info([M].[name]) AS [C] " &
                                                         "WHERE [M].[type] IN ('table', 'view')) AS columns", RX_OPT)
        sText = RewriteCalls(sText, "OBJECT_ID", Function(lstArgs) If(lstArgs.Count <> 1, Nothing,
            "(SELECT [object_id] FROM " & sObjects & " WHERE [name] = replace(replace(replace(" & lstArgs(0) & ", '[', ''), ']', ''), 'dbo.', '') COLLATE NOCASE)"))
        ' (VALUES (..), ..) AS alias(c1, ..): SQLite names a VALUES table's columns column1, ..
        sText = Regex.Replace(sText, "\(\s*(VALUES\b(?:[^()]|\((?:[^()]|\([^()]*\))*\))*)\)\s*AS\s+(\x02\d+\x02|\w+)\s*\(\s*((?:\x02\d+\x02|\w+)(?:\s*,\s*(?:\x02\d+\x02|\w+))*)\s*\)",
                              Function(m) "(SELECT " & String.Join(", ", m.Groups(3).Value.Split(","c).Select(Function(sColumn, i) "column" & (i + 1) & " AS " & sColumn.Trim())) &
                                          " FROM (" & m.Groups(1).Value & ")) AS " & m.Groups(2).Value, RX_OPT)
        ' (SELECT x FROM .. FOR XML PATH('')): the rows' x joined into one text.
        sText = RewriteForXmlPath(sText)
        ' SELECT alias = expression: SQLite reads a comparison.
        sText = RewriteSelectAliases(sText)
        ' Last identity value of this connection.
        sText = Regex.Replace(sText, "@@IDENTITY\b|\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", RX_OPT)
        ' Text + text: + beside a text literal joins strings (||), as it does in SQL Server.
        sText = Regex.Replace(sText, "(?<=\x01\d+\x01\s*)\+|\+(?=\s*\x01\d+\x01)", "||")
        ' Rows changed by the last INSERT/UPDATE/DELETE.
        sText = Regex.Replace(sText, "@@ROWCOUNT\b", "changes()", RX_OPT)
        ' STRING_AGG(text, separator) is SQLite's group_concat.
        sText = Regex.Replace(sText, "\bSTRING_AGG\s*\(", "group_concat(", RX_OPT)
        ' ISNULL(a, b) is a keyword in SQLite: IFNULL does the same.
        sText = Regex.Replace(sText, "\bISNULL\s*\(", "IFNULL(", RX_OPT)
        ' The date part of DATEADD/DATEDIFF/DATEPART goes in as text to the stand-in's functions.
        sText = Regex.Replace(sText, "\b(DATEADD|DATEDIFF|DATEPART)\s*\(\s*(\w+)\s*,", "$1('$2',", RX_OPT)
        ' YEAR(d), MONTH(d) and DAY(d) are DATEPART of that part; Access's Now() is GETDATE().
        sText = Regex.Replace(sText, "\b(YEAR|MONTH|DAY)\s*\(", "DATEPART('$1',", RX_OPT)
        sText = Regex.Replace(sText, "\bNOW\s*\(\s*\)", "GETDATE()", RX_OPT)
        ' RIGHT( is a join word in SQLite.
        sText = Regex.Replace(sText, "\bRIGHT\s*\((?!\s*SELECT\b)", "T_RIGHT(", RX_OPT)
        ' UPDATE t SET .. FROM t INNER JOIN .. and DELETE t FROM t JOIN ..: SQLite's own forms.
        sText = RewriteUpdateFrom(sText, mskSQL)
        sText = RewriteDeleteFrom(sText, mskSQL)
        ' DELETE [Table] WHERE .. : SQLite needs FROM.
        sText = Regex.Replace(sText, "^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RX_OPT)
        ' Transaction words.
        sText = Regex.Replace(sText, "^\s*BEGIN\s+TRAN(SACTION)?\b.*$", "BEGIN TRANSACTION", RX_OPT Or RegexOptions.Singleline)
        sText = Regex.Replace(sText, "^\s*(COMMIT|ROLLBACK)(\s+TRAN(SACTION)?\b.*)?$", "$1", RX_OPT Or RegexOptions.Singleline)
        ' CREATE TABLE: identity keys, (MAX) lengths, clustering words, case-insensitive text as in SQL Server's default collation.
        If Regex.IsMatch(sText, "^\s*CREATE\s+TABLE\b", RX_OPT) Then
            sText = Regex.Replace(sText, "\b(BIG|SMALL|TINY)?INT\s+IDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?(\s+(NON)?CLUSTERED)?", "INTEGER PRIMARY KEY AUTOINCREMENT", RX_OPT)
            sText = Regex.Replace(sText, "\b(N?VARCHAR|N?CHAR|N?TEXT)\s*(\(\s*(\d+|MAX)\s*\))?", "$0 COLLATE NOCASE", RX_OPT)
            sText = Regex.Replace(sText, "\b(NON)?CLUSTERED\b", "", RX_OPT)
        End If
        sText = Regex.Replace(sText, "\(\s*MAX\s*\)", "", RX_OPT)
        ' CONVERT(type, value[, style]) becomes CAST(value AS type); CAST to dates goes to the stand-in's functions.
        ' CONVERT(text type, value, style) of a date or number writes it in the style's form.
        sText = RewriteCalls(sText, "CONVERT", Function(lstArgs) If(lstArgs.Count < 2, Nothing,
            If(lstArgs.Count = 3 AndAlso Regex.IsMatch(lstArgs(0), "^\s*N?(VAR)?CHAR\b", RX_OPT), "T_STYLE(" & lstArgs(1) & ", " & lstArgs(2) & ")", "CAST(" & lstArgs(1) & " AS " & lstArgs(0) & ")")))
        sText = RewriteCalls(sText, "CAST", AddressOf RewriteCast)
        ' (SELECT ..) UNION (SELECT ..): SQLite takes no bracketed SELECT in a compound, but takes it as a FROM.
        If sText.TrimStart().StartsWith("(") Then sText = RewriteBracketedCompound(sText)
        ' TOP n becomes LIMIT n at the end of its SELECT.
        sText = RewriteTop(sText)
        Return sText
    End Function

    ''' <summary>
    ''' alias = expression, an item of a SELECT's own select list (between SELECT [DISTINCT/TOP n] and
    ''' its FROM, at its paren depth) that starts with a plain or bracketed name, becomes expression
    ''' AS alias. SET lists, conditions and SELECT @v = .. stay as they are.
    ''' </summary>
    Private Function RewriteSelectAliases(ByVal sText As String) As String
        Dim rgxSelect As New Regex("(?<![\w@#$])SELECT\s+(?:(?:DISTINCT|ALL)\s+)?(?:TOP\s*(?:\(\s*\d+\s*\)|\d+)(?:\s+PERCENT)?\s+)?", RX_OPT)
        Dim rgxEnd As New Regex("\G(?:FROM|INTO|WHERE|GROUP|HAVING|ORDER|UNION|EXCEPT|INTERSECT)(?![\w@#$])", RX_OPT)
        Dim rgxItem As New Regex("^\s*(\x02\d+\x02|[A-Za-z_]\w*)\s*=(.*)$", RX_OPT Or RegexOptions.Singleline)
        ' The last SELECT first, so a rewrite never moves a SELECT still to come.
        For Each mtcSelect As Match In rgxSelect.Matches(sText).Cast(Of Match).Reverse()
            Dim iStart As Integer = mtcSelect.Index + mtcSelect.Length
            Dim lstItems As New List(Of String)
            Dim iItemStart As Integer = iStart
            Dim iDepth As Integer = 0
            Dim i As Integer = iStart
            Do While i < sText.Length
                Dim c As Char = sText(i)
                If c = "("c Then
                    iDepth += 1
                ElseIf c = ")"c Then
                    If iDepth = 0 Then Exit Do
                    iDepth -= 1
                ElseIf iDepth = 0 AndAlso c = ";"c Then
                    Exit Do
                ElseIf iDepth = 0 AndAlso c = ","c Then
                    lstItems.Add(sText.Substring(iItemStart, i - iItemStart)) : iItemStart = i + 1
                ElseIf iDepth = 0 AndAlso Char.IsLetter(c) AndAlso Not IsWordChar(sText(i - 1)) AndAlso rgxEnd.IsMatch(sText, i) Then
                    Exit Do
                End If
                i += 1
            Loop
            lstItems.Add(sText.Substring(iItemStart, i - iItemStart))
            If Not lstItems.Exists(Function(sItem) rgxItem.IsMatch(sItem)) Then Continue For
            Dim sList As String = String.Join(",", lstItems.Select(Function(sItem) rgxItem.Replace(sItem, " $2 AS $1 ")))
            sText = sText.Substring(0, iStart) & sList & sText.Substring(i)
        Next
        Return sText
    End Function

    ''' <summary>(SELECT x FROM .. FOR XML PATH('')) becomes (SELECT group_concat(x, '') FROM ..).</summary>
    Private Function RewriteForXmlPath(ByVal sText As String) As String
        Dim rgxForXml As New Regex("\bFOR\s+XML\s+PATH\s*\(\s*\x01\d+\x01\s*\)", RX_OPT)
        Dim mtcForXml As Match = rgxForXml.Match(sText)
        Do While mtcForXml.Success
            ' The bracket that opens the subquery.
            Dim iOpen As Integer = mtcForXml.Index - 1
            Dim iDepth As Integer = 0
            Do While iOpen >= 0 AndAlso Not (sText(iOpen) = "("c AndAlso iDepth = 0)
                If sText(iOpen) = ")"c Then iDepth += 1 Else If sText(iOpen) = "("c Then iDepth -= 1
                iOpen -= 1
            Loop
            Dim sSubquery As String = sText.Substring(iOpen + 1, mtcForXml.Index - iOpen - 1)
            Dim iSelect As Integer = FindTopLevel(sSubquery, "SELECT", 0)
            Dim iFrom As Integer = If(iSelect < 0, -1, FindTopLevel(sSubquery, "FROM", iSelect))
            If iOpen < 0 OrElse iFrom < 0 Then Exit Do
            sSubquery = sSubquery.Substring(0, iSelect) & "SELECT group_concat(" & sSubquery.Substring(iSelect + 6, iFrom - iSelect - 6) & ", '') " & sSubquery.Substring(iFrom)
            sText = sText.Substring(0, iOpen + 1) & sSubquery & sText.Substring(mtcForXml.Index + mtcForXml.Length)
            mtcForXml = rgxForXml.Match(sText)
        Loop
        Return sText
    End Function

    Private Function RewriteCast(ByVal lstArgs As List(Of String)) As String
        If lstArgs.Count <> 1 Then Return Nothing
        Dim mtcAs As Match = Regex.Match(lstArgs(0), "^(.*)\bAS\s+(\w+)\s*(\([^()]*\))?\s*$", RX_OPT Or RegexOptions.Singleline)
        If Not mtcAs.Success Then Return Nothing
        Select Case mtcAs.Groups(2).Value.ToUpperInvariant()
            Case "DATE"
                Return "T_DATE(" & mtcAs.Groups(1).Value & ")"
            Case "DATETIME", "SMALLDATETIME", "DATETIME2", "DATETIMEOFFSET"
                Return "T_DATETIME(" & mtcAs.Groups(1).Value & ")"
            Case "TIME"
                Return "T_TIME(" & mtcAs.Groups(1).Value & ")"
            Case "VARCHAR", "NVARCHAR", "CHAR", "NCHAR"
                ' Text of CAST(v AS DECIMAL(p, s)): SQL Server writes s decimals (25 -> '25.00'), SQLite's number text none.
                Dim mtcDecimal As Match = Regex.Match(mtcAs.Groups(1).Value, "^\s*CAST\s*\((.*)\bAS\s+(DECIMAL|NUMERIC)\s*\(\s*\d+\s*,\s*(\d+)\s*\)\s*\)\s*$", RX_OPT Or RegexOptions.Singleline)
                If Not mtcDecimal.Success Then Return Nothing
                Dim sValue As String = mtcDecimal.Groups(1).Value
                Return "CASE WHEN (" & sValue & ") IS NULL THEN NULL ELSE printf('%." & mtcDecimal.Groups(3).Value & "f', " & sValue & ") END"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>Finds NAME( .. ) calls (innermost first) and lets fnRewrite give new text from the top-level arguments (Nothing keeps the call).</summary>
    Private Function RewriteCalls(ByVal sText As String, ByVal sName As String, ByVal fnRewrite As Func(Of List(Of String), String)) As String
        Dim rgxCall As New Regex("\b" & sName & "\s*\(", RX_OPT)
        Dim iFrom As Integer = sText.Length
        Do
            ' Right to left, so nested calls are rewritten before the call around them.
            Dim mtcCall As Match = Nothing
            For Each mtcTry As Match In rgxCall.Matches(sText)
                If mtcTry.Index < iFrom Then mtcCall = mtcTry
            Next
            If mtcCall Is Nothing Then Exit Do
            iFrom = mtcCall.Index
            Dim iClose As Integer
            Dim lstArgs As List(Of String) = SplitArguments(sText, mtcCall.Index + mtcCall.Length, iClose)
            If iClose < 0 Then Continue Do
            Dim sNew As String = fnRewrite(lstArgs)
            If sNew IsNot Nothing Then sText = sText.Substring(0, mtcCall.Index) & sNew & sText.Substring(iClose + 1)
        Loop
        Return sText
    End Function

    ''' <summary>The top-level arguments of a call from iArgStart (just after its "("); iClose gets the position of its ")", -1 when it has none.</summary>
    Private Function SplitArguments(ByVal sText As String, ByVal iArgStart As Integer, ByRef iClose As Integer) As List(Of String)
        Dim lstArgs As New List(Of String)
        Dim iDepth As Integer = 0
        iClose = -1
        For i As Integer = iArgStart To sText.Length - 1
            If sText(i) = "("c Then
                iDepth += 1
            ElseIf sText(i) = ")"c Then
                If iDepth = 0 Then iClose = i : Exit For
                iDepth -= 1
            ElseIf sText(i) = ","c AndAlso iDepth = 0 Then
                lstArgs.Add(sText.Substring(iArgStart, i - iArgStart)) : iArgStart = i + 1
            End If
        Next
        If iClose >= 0 Then lstArgs.Add(sText.Substring(iArgStart, iClose - iArgStart))
        Return lstArgs
    End Function

    ''' <summary>Position of the first word matching sPattern at paren depth 0 from iStart, or -1; iLength gets its length.</summary>
    Private Function FindTopLevel(ByVal sText As String, ByVal sPattern As String, ByVal iStart As Integer, Optional ByRef iLength As Integer = 0) As Integer
        Dim rgxWord As New Regex("\G(?:" & sPattern & ")(?![\w@#$])", RX_OPT)
        Dim rgxMark As New Regex("\G(?:" & sPattern & ")", RX_OPT)
        Dim iDepth As Integer = 0
        For i As Integer = 0 To sText.Length - 1
            If sText(i) = "("c Then
                iDepth += 1
            ElseIf sText(i) = ")"c Then
                iDepth -= 1
            ElseIf iDepth = 0 AndAlso i >= iStart AndAlso Not (Char.IsLetter(sText(i)) AndAlso i > 0 AndAlso IsWordChar(sText(i - 1))) Then
                ' Words must stand alone; a mark such as "," need not.
                Dim mtcWord As Match = If(Char.IsLetter(sText(i)), rgxWord, rgxMark).Match(sText, i)
                If mtcWord.Success Then
                    iLength = mtcWord.Length
                    Return i
                End If
            End If
        Next
        Return -1
    End Function

    ''' <summary>One table source of a FROM clause: the first (no join word), or a join's source and ON condition.</summary>
    Private Class TableSource
        Public Source As String
        Public Condition As String
        Public JoinWord As String
    End Class

    Private Function SplitSources(ByVal sFrom As String) As List(Of TableSource)
        Dim lstSources As New List(Of TableSource)
        Dim sJoinWords As String = "(?:INNER\s+|LEFT\s+(?:OUTER\s+)?|RIGHT\s+(?:OUTER\s+)?|FULL\s+(?:OUTER\s+)?|CROSS\s+)?JOIN"
        Dim iLength As Integer
        Dim iJoin As Integer = FindTopLevel(sFrom, sJoinWords, 0, iLength)
        lstSources.Add(New TableSource With {.Source = If(iJoin < 0, sFrom, sFrom.Substring(0, iJoin)).Trim(), .JoinWord = ""})
        Do While iJoin >= 0
            Dim sWord As String = sFrom.Substring(iJoin, iLength)
            Dim iNext As Integer = FindTopLevel(sFrom, sJoinWords, iJoin + iLength, iLength)
            Dim sPart As String = If(iNext < 0, sFrom.Substring(iJoin + sWord.Length), sFrom.Substring(iJoin + sWord.Length, iNext - iJoin - sWord.Length))
            Dim iOn As Integer = FindTopLevel(sPart, "ON", 0)
            lstSources.Add(New TableSource With {.JoinWord = Regex.Replace(sWord.ToUpperInvariant(), "\s+", " "),
                                                 .Source = If(iOn < 0, sPart, sPart.Substring(0, iOn)).Trim(),
                                                 .Condition = If(iOn < 0, Nothing, sPart.Substring(iOn + 2).Trim())})
            iJoin = iNext
        Loop
        Return lstSources
    End Function

    ''' <summary>The table name and the alias (the name when none) of a table source.</summary>
    Private Sub SourceNames(ByVal sSource As String, ByRef sName As String, ByRef sAlias As String)
        Dim sParts() As String = Regex.Split(sSource.Trim(), "\s+(?:AS\s+)?", RX_OPT)
        sName = sParts(0)
        sAlias = sParts(sParts.Length - 1)
    End Sub

    ''' <summary>
    ''' UPDATE t SET t.a = .. FROM t INNER JOIN x ON c WHERE w becomes UPDATE t SET a = .. FROM x
    ''' WHERE (c) AND (w): SQLite names the target once and lets no ON refer to it. Inner joins only.
    ''' </summary>
    Private Function RewriteUpdateFrom(ByVal sText As String, ByVal mskSQL As MaskedSql) As String
        Dim mtcUpdate As Match = Regex.Match(sText, "^\s*UPDATE\s+(\S+)\s+SET\b", RX_OPT)
        If Not mtcUpdate.Success Then Return sText
        Dim iFrom As Integer = FindTopLevel(sText, "FROM", mtcUpdate.Length)
        If iFrom < 0 Then Return sText
        Dim iWhere As Integer = FindTopLevel(sText, "WHERE", iFrom)
        Dim sSets As String = sText.Substring(mtcUpdate.Length, iFrom - mtcUpdate.Length)
        Dim sFrom As String = If(iWhere < 0, sText.Substring(iFrom + 4), sText.Substring(iFrom + 4, iWhere - iFrom - 4))
        Dim lstConditions As New List(Of String)
        ' FROM ( t JOIN x ON .. ): brackets round the whole of the joined sources change nothing.
        Dim iClose As Integer
        Do While Regex.IsMatch(sFrom, "^\s*\((?!\s*SELECT\b)", RX_OPT)
            Dim iOpen As Integer = sFrom.IndexOf("("c)
            SplitArguments(sFrom, iOpen + 1, iClose)
            If iClose < 0 OrElse sFrom.Substring(iClose + 1).Trim() <> "" Then Exit Do
            sFrom = sFrom.Substring(iOpen + 1, iClose - iOpen - 1)
        Loop

        Dim sTarget As String = mtcUpdate.Groups(1).Value
        Dim sTable As String = sTarget
        Dim sTargetAlias As String = sTarget
        Dim bFound As Boolean = False
        Dim lstOthers As New List(Of String)
        Dim lstSources As List(Of TableSource) = SplitSources(sFrom)
        Dim iTarget As Integer = lstSources.FindIndex(Function(typSource)
                                                         Dim sName As String = "", sAlias As String = ""
                                                         SourceNames(typSource.Source, sName, sAlias)
                                                         Return PlainName(sAlias, mskSQL).Equals(PlainName(sTarget, mskSQL), StringComparison.OrdinalIgnoreCase)
                                                     End Function)
        ' A target LEFT JOINed changes only the rows that it joins, as when it is INNER JOINed.
        If iTarget > 0 AndAlso lstSources(iTarget).JoinWord.StartsWith("LEFT") Then lstSources(iTarget).JoinWord = "INNER JOIN"
        If lstSources.Skip(1).Any(Function(typJoin) typJoin.JoinWord.StartsWith("LEFT")) AndAlso
           lstSources.Skip(1).All(Function(typJoin) typJoin.JoinWord.StartsWith("LEFT") OrElse typJoin.JoinWord = "JOIN" OrElse typJoin.JoinWord = "INNER JOIN") Then
            If iTarget < 0 Then Return sText
            Return RewriteUpdateLeftJoin(lstSources, iTarget, sSets, If(iWhere < 0, "", sText.Substring(iWhere + 5)))
        End If
        For Each typSource As TableSource In lstSources
            If typSource.JoinWord <> "" AndAlso typSource.JoinWord <> "JOIN" AndAlso typSource.JoinWord <> "INNER JOIN" Then Return sText
            Dim sName As String = "", sAlias As String = ""
            SourceNames(typSource.Source, sName, sAlias)
            If Not bFound AndAlso PlainName(sAlias, mskSQL).Equals(PlainName(sTarget, mskSQL), StringComparison.OrdinalIgnoreCase) Then
                bFound = True
                sTable = sName
                sTargetAlias = sAlias
            Else
                lstOthers.Add(typSource.Source)
            End If
            If typSource.Condition IsNot Nothing Then lstConditions.Add(typSource.Condition)
        Next
        If Not bFound Then Return sText
        If iWhere >= 0 Then lstConditions.Add(sText.Substring(iWhere + 5))

        ' The target's columns are named bare on the left of each assignment.
        Dim sbSets As New StringBuilder
        Dim iSetStart As Integer = 0
        Dim iComma As Integer
        Do
            iComma = FindTopLevel(sSets, ",", iSetStart)
            Dim sSet As String = If(iComma < 0, sSets.Substring(iSetStart), sSets.Substring(iSetStart, iComma - iSetStart))
            sbSets.Append(Regex.Replace(sSet, "^\s*(\x02\d+\x02|\w+)\s*\.\s*(?=(\x02\d+\x02|\w+)\s*=)", " ")).Append(If(iComma < 0, "", ","))
            iSetStart = iComma + 1
        Loop While iComma >= 0

        Return "UPDATE " & sTable & If(sTargetAlias.Equals(sTable, StringComparison.OrdinalIgnoreCase), "", " AS " & sTargetAlias) &
               " SET " & sbSets.ToString() &
               If(lstOthers.Count = 0, "", " FROM " & String.Join(", ", lstOthers)) &
               If(lstConditions.Count = 0, "", " WHERE (" & String.Join(") AND (", lstConditions) & ")")
    End Function

    ''' <summary>
    ''' UPDATE t SET a = e FROM s LEFT JOIN x ON c [INNER JOIN t ON ct] .. WHERE w becomes UPDATE t SET
    ''' a = (SELECT e FROM s LEFT JOIN x ON c .. WHERE ct AND w) WHERE EXISTS (SELECT 1 FROM s LEFT JOIN
    ''' x ON c .. WHERE ct AND w), the other sources read for each row of t (with t the first source, s
    ''' is (SELECT 1)): each row of t that the joins and w keep gets its value of e, with x's columns
    ''' NULL where nothing joins, as in SQL Server.
    ''' </summary>
    Private Function RewriteUpdateLeftJoin(ByVal lstSources As List(Of TableSource), ByVal iTarget As Integer, ByVal sSets As String, ByVal sWhere As String) As String
        Dim sName As String = "", sAlias As String = ""
        SourceNames(lstSources(iTarget).Source, sName, sAlias)
        Dim lstConditions As New List(Of String)
        Dim lstJoins As List(Of TableSource) = lstSources.Where(Function(typSource, i) i > 0 AndAlso i <> iTarget).ToList()
        Dim sFrom As String = If(iTarget = 0, "(SELECT 1) AS StandIn_One", lstSources(0).Source) & " " &
                              String.Join(" ", lstJoins.Select(Function(typSource) typSource.JoinWord & " " & typSource.Source & If(typSource.Condition Is Nothing, "", " ON " & typSource.Condition)))
        If iTarget > 0 AndAlso lstSources(iTarget).Condition IsNot Nothing Then lstConditions.Add(lstSources(iTarget).Condition)
        If sWhere.Trim() <> "" Then lstConditions.Add(sWhere)
        sFrom &= If(lstConditions.Count = 0, "", " WHERE (" & String.Join(") AND (", lstConditions) & ")")
        Dim sbSets As New StringBuilder
        Dim iSetStart As Integer = 0
        Dim iComma As Integer
        Do
            iComma = FindTopLevel(sSets, ",", iSetStart)
            Dim sSet As String = If(iComma < 0, sSets.Substring(iSetStart), sSets.Substring(iSetStart, iComma - iSetStart))
            Dim iEquals As Integer = sSet.IndexOf("="c)
            Dim sColumn As String = Regex.Replace(sSet.Substring(0, iEquals), "^\s*(\x02\d+\x02|\w+)\s*\.\s*", " ")
            sbSets.Append(sColumn & "= (SELECT " & sSet.Substring(iEquals + 1) & " FROM " & sFrom & ")").Append(If(iComma < 0, "", ","))
            iSetStart = iComma + 1
        Loop While iComma >= 0
        Return "UPDATE " & sName & If(sAlias.Equals(sName, StringComparison.OrdinalIgnoreCase), "", " AS " & sAlias) & " SET " & sbSets.ToString() &
               " WHERE EXISTS (SELECT 1 FROM " & sFrom & ")"
    End Function

    ''' <summary>DELETE [FROM] t FROM t JOIN .. WHERE w becomes DELETE FROM t WHERE rowid IN (SELECT t.rowid FROM t JOIN .. WHERE w).</summary>
    Private Function RewriteDeleteFrom(ByVal sText As String, ByVal mskSQL As MaskedSql) As String
        Dim mtcDelete As Match = Regex.Match(sText, "^\s*DELETE\s+(?:FROM\s+)?(?!FROM\b)(\S+)\s+FROM\b", RX_OPT)
        If Not mtcDelete.Success Then Return sText
        Dim sTarget As String = mtcDelete.Groups(1).Value
        Dim sRest As String = sText.Substring(mtcDelete.Length)
        Dim iWhere As Integer = FindTopLevel(sRest, "WHERE", 0)
        Dim sTable As String = sTarget
        For Each typSource As TableSource In SplitSources(If(iWhere < 0, sRest, sRest.Substring(0, iWhere)))
            Dim sName As String = "", sAlias As String = ""
            SourceNames(typSource.Source, sName, sAlias)
            If PlainName(sAlias, mskSQL).Equals(PlainName(sTarget, mskSQL), StringComparison.OrdinalIgnoreCase) Then sTable = sName
        Next
        Return "DELETE FROM " & sTable & " WHERE rowid IN (SELECT " & sTarget & ".rowid FROM " & sRest & ")"
    End Function

    Private Function RewriteBracketedCompound(ByVal sText As String) As String
        Dim sbText As New StringBuilder
        Dim iDepth As Integer = 0
        For i As Integer = 0 To sText.Length - 1
            If sText(i) = "("c Then
                If iDepth = 0 AndAlso Regex.IsMatch(sText.Substring(i + 1), "^\s*SELECT\b", RX_OPT) Then sbText.Append(" SELECT * FROM ")
                iDepth += 1
            ElseIf sText(i) = ")"c Then
                iDepth -= 1
            End If
            sbText.Append(sText(i))
        Next
        Return sbText.ToString()
    End Function

    Private Function RewriteTop(ByVal sText As String) As String
        Dim rgxTop As New Regex("\bTOP\s*(?:\(\s*(\d+)\s*\)|(\d+))(\s+PERCENT)?", RX_OPT)
        Do
            Dim mtcTop As Match = rgxTop.Match(sText)
            If Not mtcTop.Success Then Exit Do
            Dim sCount As String = mtcTop.Groups(1).Value & mtcTop.Groups(2).Value
            Dim iEnd As Integer = mtcTop.Index + mtcTop.Length
            ' TOP 100 PERCENT is every row.
            If mtcTop.Groups(3).Success AndAlso CInt(sCount) >= 100 Then
                sText = sText.Substring(0, mtcTop.Index) & " " & sText.Substring(iEnd)
                Continue Do
            End If
            Dim iDepth As Integer = 0
            Dim iInsert As Integer = sText.Length
            For i As Integer = iEnd To sText.Length - 1
                If sText(i) = "("c Then
                    iDepth += 1
                ElseIf sText(i) = ")"c Then
                    If iDepth = 0 Then iInsert = i : Exit For
                    iDepth -= 1
                End If
            Next
            sText = sText.Substring(0, mtcTop.Index) & " " & sText.Substring(iEnd, iInsert - iEnd) & " LIMIT " & sCount & " " & sText.Substring(iInsert)
        Loop
        Return sText
    End Function

#End Region

End Module
