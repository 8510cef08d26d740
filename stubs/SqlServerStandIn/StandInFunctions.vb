' Stand-in for SQL Server and the MS Access engine on SQLite (Mono.Data.Sqlite): not a database server.
' The T-SQL / Access functions the project's SQL calls that SQLite lacks, as SQLite scalar
' functions. Dates are read in any form SqlRewrites.ToDate knows and written as SqlRewrites.DateText.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module StandInFunctions

    Private _bRegistered As Boolean = False

    Friend Sub Register()
        If _bRegistered Then Return
        _bRegistered = True
        For Each typFunction As Type In {GetType(FnGetDate), GetType(FnDateAdd), GetType(FnDateDiff), GetType(FnDatePart),
                                         GetType(FnRight), GetType(FnDate), GetType(FnDateTime), GetType(FnServerProperty), GetType(FnLike),
                                         GetType(FnSysDateTimeOffset), GetType(FnNewID), GetType(FnDataLength), GetType(FnStuff), GetType(FnTime), GetType(FnStyle)}
            SqliteFunction.RegisterFunction(typFunction)
        Next
    End Sub

    ''' <summary>A failure inside a function becomes an SQLite error of the statement (returned, not thrown through SQLite).</summary>
    Public MustInherit Class StandInFunction
        Inherits SqliteFunction

        Public NotOverridable Overrides Function Invoke(args() As Object) As Object
            Try
                Return Compute(args)
            Catch ex As Exception
                Return ex
            End Try
        End Function

        Protected MustOverride Function Compute(args() As Object) As Object
    End Class

    ''' <summary>A date argument; a number is that many days from 1900-01-01, as SQL Server reads a number as a datetime (DATEDIFF(dd, 0, d)).</summary>
    Private Function ArgDate(ByVal oValue As Object, ByRef dtValue As DateTime) As Boolean
        If TypeOf oValue Is Long OrElse TypeOf oValue Is Double Then dtValue = New DateTime(1900, 1, 1).AddDays(Convert.ToDouble(oValue)) : Return True
        Return SqlRewrites.ToDate(oValue, dtValue)
    End Function

    ''' <summary>DATEPART names as SQL Server spells them.</summary>
    Private Function PartName(ByVal oPart As Object) As String
        Select Case Convert.ToString(oPart).Trim().ToLowerInvariant()
            Case "year", "yy", "yyyy" : Return "year"
            Case "quarter", "qq", "q" : Return "quarter"
            Case "month", "mm", "m" : Return "month"
            Case "dayofyear", "dy", "y" : Return "dayofyear"
            Case "day", "dd", "d" : Return "day"
            Case "week", "wk", "ww" : Return "week"
            Case "weekday", "dw", "w" : Return "weekday"
            Case "hour", "hh" : Return "hour"
            Case "minute", "mi", "n" : Return "minute"
            Case "second", "ss", "s" : Return "second"
            Case "millisecond", "ms" : Return "millisecond"
            Case Else : Throw New StandInException("Unknown date part: " & Convert.ToString(oPart))
        End Select
    End Function

    <SqliteFunction(Name:="GETDATE", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnGetDate
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Return SqlRewrites.DateText(DateTime.Now)
        End Function
    End Class

    ''' <summary>SYSDATETIMEOFFSET(): the local time; a datetime column keeps it without its offset, as in SQL Server.</summary>
    <SqliteFunction(Name:="SYSDATETIMEOFFSET", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnSysDateTimeOffset
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Return SqlRewrites.DateText(DateTime.Now)
        End Function
    End Class

    <SqliteFunction(Name:="NEWID", Arguments:=0, FuncType:=FunctionType.Scalar)>
    Public Class FnNewID
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Return Guid.NewGuid().ToString().ToUpperInvariant()
        End Function
    End Class

    ''' <summary>DATALENGTH(x): the bytes of a binary value, or of a text as nvarchar (two a character).</summary>
    <SqliteFunction(Name:="DATALENGTH", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnDataLength
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            If args(0) Is DBNull.Value Then Return DBNull.Value
            If TypeOf args(0) Is Byte() Then Return CLng(CType(args(0), Byte()).Length)
            ' Every text counts two bytes a character here and a number counts twice the length of
            ' its text; SQL Server gives one byte a character for varchar in a single-byte
            ' collation, and for a number the storage size of its type, 4 for an int.
            Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).Length * 2)
        End Function
    End Class

    ''' <summary>STUFF(text, start, length, insert): the text with its characters from start (1 the first) for length replaced by insert.</summary>
    <SqliteFunction(Name:="STUFF", Arguments:=4, FuncType:=FunctionType.Scalar)>
    Public Class FnStuff
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            If args(0) Is DBNull.Value OrElse args(1) Is DBNull.Value OrElse args(2) Is DBNull.Value Then Return DBNull.Value
            Dim sText As String = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            Dim iStart As Integer = Convert.ToInt32(args(1))
            Dim iLength As Integer = Convert.ToInt32(args(2))
            If iStart < 1 OrElse iStart > sText.Length OrElse iLength < 0 Then Return DBNull.Value
            Return sText.Substring(0, iStart - 1) & Convert.ToString(args(3), CultureInfo.InvariantCulture) & sText.Substring(Math.Min(sText.Length, iStart - 1 + iLength))
        End Function
    End Class

    <SqliteFunction(Name:="DATEADD", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateAdd
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Dim dtValue As DateTime
            If args(1) Is DBNull.Value OrElse Not ArgDate(args(2), dtValue) Then Return DBNull.Value
            Dim dNumber As Double = Convert.ToDouble(args(1), CultureInfo.InvariantCulture)
            Dim iNumber As Integer = CInt(Math.Truncate(dNumber))
            Select Case PartName(args(0))
                Case "year" : dtValue = dtValue.AddYears(iNumber)
                Case "quarter" : dtValue = dtValue.AddMonths(iNumber * 3)
                Case "month" : dtValue = dtValue.AddMonths(iNumber)
                Case "week" : dtValue = dtValue.AddDays(iNumber * 7)
                Case "hour" : dtValue = dtValue.AddHours(iNumber)
                Case "minute" : dtValue = dtValue.AddMinutes(iNumber)
                Case "second" : dtValue = dtValue.AddSeconds(iNumber)
                Case "millisecond" : dtValue = dtValue.AddMilliseconds(iNumber)
                Case Else : dtValue = dtValue.AddDays(iNumber)
            End Select
            Return SqlRewrites.DateText(dtValue)
        End Function
    End Class

    ''' <summary>Counts the boundaries of the part crossed from the second to the third argument, as SQL Server does.</summary>
    <SqliteFunction(Name:="DATEDIFF", Arguments:=3, FuncType:=FunctionType.Scalar)>
    Public Class FnDateDiff
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Dim dtFrom, dtTo As DateTime
            If Not ArgDate(args(1), dtFrom) OrElse Not ArgDate(args(2), dtTo) Then Return DBNull.Value
            Select Case PartName(args(0))
                Case "year" : Return CLng(dtTo.Year - dtFrom.Year)
                Case "quarter" : Return CLng((dtTo.Year - dtFrom.Year) * 4 + (dtTo.Month - 1) \ 3 - (dtFrom.Month - 1) \ 3)
                Case "month" : Return CLng((dtTo.Year - dtFrom.Year) * 12 + dtTo.Month - dtFrom.Month)
                Case "week" : Return CLng((dtTo.Date.AddDays(-CInt(dtTo.DayOfWeek)) - dtFrom.Date.AddDays(-CInt(dtFrom.DayOfWeek))).TotalDays / 7)
                Case "hour" : Return CLng(Math.Floor((dtTo - dtTo.Date).TotalHours) - Math.Floor((dtFrom - dtFrom.Date).TotalHours) + (dtTo.Date - dtFrom.Date).TotalDays * 24)
                Case "minute" : Return CLng((New DateTime(dtTo.Ticks - dtTo.Ticks Mod TimeSpan.TicksPerMinute) - New DateTime(dtFrom.Ticks - dtFrom.Ticks Mod TimeSpan.TicksPerMinute)).TotalMinutes)
                Case "second" : Return CLng((New DateTime(dtTo.Ticks - dtTo.Ticks Mod TimeSpan.TicksPerSecond) - New DateTime(dtFrom.Ticks - dtFrom.Ticks Mod TimeSpan.TicksPerSecond)).TotalSeconds)
                Case "millisecond" : Return CLng((dtTo - dtFrom).TotalMilliseconds)
                Case Else : Return CLng((dtTo.Date - dtFrom.Date).TotalDays)
            End Select
        End Function
    End Class

    <SqliteFunction(Name:="DATEPART", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnDatePart
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Dim dtValue As DateTime
            If Not ArgDate(args(1), dtValue) Then Return DBNull.Value
            Select Case PartName(args(0))
                Case "year" : Return CLng(dtValue.Year)
                Case "quarter" : Return CLng((dtValue.Month - 1) \ 3 + 1)
                Case "month" : Return CLng(dtValue.Month)
                Case "dayofyear" : Return CLng(dtValue.DayOfYear)
                Case "week" : Return CLng(CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dtValue, CalendarWeekRule.FirstDay, DayOfWeek.Sunday))
                ' Sunday is always 1 here and weeks always start on Sunday; in SQL Server weekday
                ' and week follow SET DATEFIRST, and match this only when the first day is Sunday,
                ' as under us_english.
                Case "weekday" : Return CLng(dtValue.DayOfWeek) + 1
                Case "hour" : Return CLng(dtValue.Hour)
                Case "minute" : Return CLng(dtValue.Minute)
                Case "second" : Return CLng(dtValue.Second)
                Case "millisecond" : Return CLng(dtValue.Millisecond)
                Case Else : Return CLng(dtValue.Day)
            End Select
        End Function
    End Class

    <SqliteFunction(Name:="T_RIGHT", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnRight
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            If args(0) Is DBNull.Value OrElse args(1) Is DBNull.Value Then Return DBNull.Value
            Dim sText As String = Convert.ToString(args(0), CultureInfo.InvariantCulture)
            ' A negative length gives an empty text here, where SQL Server's RIGHT raises an
            ' error.
            Dim iLength As Integer = Math.Max(0, Math.Min(sText.Length, Convert.ToInt32(args(1))))
            Return sText.Substring(sText.Length - iLength)
        End Function
    End Class

    ''' <summary>CAST(x AS DATE): the date as yyyy-MM-dd.</summary>
    <SqliteFunction(Name:="T_DATE", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnDate
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Dim dtValue As DateTime
            Return If(ArgDate(args(0), dtValue), CObj(dtValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)), DBNull.Value)
        End Function
    End Class

    ''' <summary>CAST(x AS DATETIME): the stored date form.</summary>
    <SqliteFunction(Name:="T_DATETIME", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnDateTime
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Dim dtValue As DateTime
            Return If(ArgDate(args(0), dtValue), CObj(SqlRewrites.DateText(dtValue)), DBNull.Value)
        End Function
    End Class

    ''' <summary>CAST(x AS TIME): the time of day as HH:mm:ss.</summary>
    <SqliteFunction(Name:="T_TIME", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnTime
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Dim dtValue As DateTime
            Dim tsValue As TimeSpan
            ' Fractions of a second are dropped here; SQL Server's CAST(x AS TIME) keeps them to
            ' seven places, as 14:05:09.1230000.
            If TypeOf args(0) Is String AndAlso TimeSpan.TryParse(CStr(args(0)), CultureInfo.InvariantCulture, tsValue) Then Return tsValue.ToString("hh\:mm\:ss", CultureInfo.InvariantCulture)
            Return If(ArgDate(args(0), dtValue), CObj(dtValue.ToString("HH:mm:ss", CultureInfo.InvariantCulture)), DBNull.Value)
        End Function
    End Class

    ''' <summary>
    ''' CONVERT(text type, value, style): a date or time in the style's form (101 MM/dd/yyyy, 102
    ''' yyyy.MM.dd, 103 dd/MM/yyyy, 104 dd.MM.yyyy, 108 HH:mm:ss, 111 yyyy/MM/dd, 112 yyyyMMdd, 120
    ''' and 121 yyyy-MM-dd HH:mm:ss[.fff]); a number in style 1 with thousands separated and two
    ''' decimals; any other value as its text.
    ''' </summary>
    <SqliteFunction(Name:="T_STYLE", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnStyle
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            If args(0) Is DBNull.Value Then Return DBNull.Value
            Dim iStyle As Integer = Convert.ToInt32(args(1))
            If TypeOf args(0) IsNot String Then
                Dim dValue As Double = Convert.ToDouble(args(0), CultureInfo.InvariantCulture)
                Return If(iStyle = 1, dValue.ToString("#,##0.00", CultureInfo.InvariantCulture), Convert.ToString(args(0), CultureInfo.InvariantCulture))
            End If
            Dim dicForms As New Dictionary(Of Integer, String) From {{101, "MM/dd/yyyy"}, {102, "yyyy.MM.dd"}, {103, "dd/MM/yyyy"}, {104, "dd.MM.yyyy"}, {108, "HH:mm:ss"},
                                                                     {111, "yyyy/MM/dd"}, {112, "yyyyMMdd"}, {120, "yyyy-MM-dd HH:mm:ss"}, {121, "yyyy-MM-dd HH:mm:ss.fff"}}
            Dim dtValue As DateTime
            If Not dicForms.ContainsKey(iStyle) Then Return args(0)
            If iStyle = 108 Then Return New FnTime().Invoke(New Object() {args(0)})
            Return If(SqlRewrites.IsDateText(CStr(args(0))) AndAlso ArgDate(args(0), dtValue), CObj(dtValue.ToString(dicForms(iStyle), CultureInfo.InvariantCulture)), args(0))
        End Function
    End Class

    ''' <summary>SERVERPROPERTY: the stand-in is no SQL Server, so every property is NULL (unknown).</summary>
    <SqliteFunction(Name:="SERVERPROPERTY", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Public Class FnServerProperty
        Inherits StandInFunction
        Protected Overrides Function Compute(args() As Object) As Object
            Return DBNull.Value
        End Function
    End Class

    ''' <summary>
    ''' x LIKE pattern with SQL Server's pattern: % _ [abc] [a-z] [^a], case-insensitive (SQLite
    ''' calls like(pattern, x) for the operator).
    ''' </summary>
    <SqliteFunction(Name:="LIKE", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class FnLike
        Inherits StandInFunction

        Private Shared ReadOnly _dicPatterns As New ConcurrentDictionary(Of String, Regex)

        Protected Overrides Function Compute(args() As Object) As Object
            If args(0) Is DBNull.Value OrElse args(1) Is DBNull.Value Then Return DBNull.Value
            Dim rgxPattern As Regex = _dicPatterns.GetOrAdd(Convert.ToString(args(0), CultureInfo.InvariantCulture), AddressOf ToRegex)
            Return If(rgxPattern.IsMatch(Convert.ToString(args(1), CultureInfo.InvariantCulture)), 1L, 0L)
        End Function

        Private Shared Function ToRegex(ByVal sPattern As String) As Regex
            Dim sbRegex As New StringBuilder("^")
            Dim i As Integer = 0
            Do While i < sPattern.Length
                Dim c As Char = sPattern(i)
                Dim iClose As Integer = If(c = "["c, sPattern.IndexOf("]"c, i + 1), -1)
                If c = "%"c Then
                    sbRegex.Append(".*")
                ElseIf c = "_"c Then
                    sbRegex.Append("."c)
                ElseIf iClose > i + 1 Then
                    Dim sClass As String = sPattern.Substring(i + 1, iClose - i - 1)
                    Dim bNot As Boolean = sClass.StartsWith("^")
                    If bNot Then sClass = sClass.Substring(1)
                    sbRegex.Append("[").Append(If(bNot, "^", "")).Append(sClass.Replace("\", "\\").Replace("[", "\[")).Append("]")
                    i = iClose
                Else
                    sbRegex.Append(Regex.Escape(c.ToString()))
                End If
                i += 1
            Loop
            ' Matching is always case-insensitive here; in SQL Server it follows the collation, so
            ' under a case-sensitive one 'A' LIKE 'a' is false.
            Return New Regex(sbRegex.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
        End Function
    End Class

End Module
