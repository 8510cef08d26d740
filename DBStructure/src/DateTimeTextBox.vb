''' <summary>
''' Text box for entering a time and a date together, which on leaving rewrites loose typed input
''' into the fixed layout "HH:mm dd/MM/yyyy dddd" and later reads it back as a DateTime. Leaving the
''' box calls SetTextFromString, which passes the same trimmed text to GetTime for the leading time
''' part and to GetDate for the trailing date part. Each of these falls back to the current time or
''' today's date when its part cannot be read. GetValue parses that fixed layout, and GetDateOnly
''' and GetTimeOnly split its result. Every method sends errors to ConnectionObject's chlHandler, so
''' ConnectionObject must be assigned before any error can be reported.
''' </summary>
Public Class DateTimeTextBox : Inherits AdvancedTextBox.StdTextBox

    ''' <summary>
    ''' Supplies the chlHandler that every catch block in this control calls, so it has to be set
    ''' before the control is used.
    ''' </summary>
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Public Property ConnectionObject As LANTAVIA.Interfaces.IConnectionVars
        Get
            Return _typConnection
        End Get
        Set(value As LANTAVIA.Interfaces.IConnectionVars)
            _typConnection = value
        End Set
    End Property

    ''' <summary>
    ''' When True, a box left blank stays blank; when False, blank input is filled with the current
    ''' time and today's date on leaving.
    ''' </summary>
    Private _bAllowNullValue As Boolean = False
    Public Property AllowNullValue As Boolean
        Get
            Return _bAllowNullValue
        End Get
        Set(value As Boolean)
            _bAllowNullValue = value
        End Set
    End Property

    Private _ttpText As New ToolTip
    Public Sub New()

        ' Shows the format hint 10 ms after the pointer rests on the box and hides it after 5
        ' seconds.
        With _ttpText
            .InitialDelay = 10
            .AutoPopDelay = 5000
        End With : _ttpText.SetToolTip(Me, "HH:mm DD/MM/YYYY")

    End Sub

    ''' <summary>
    ''' Selects all text so the next keystroke replaces the whole value; unlike the Enter handler
    ''' below it has no Handles clause.
    ''' </summary>
    Public Overridable Sub DateTimeTextBox_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            SelectText()
        Catch ex As Exception
            ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting everything on entry lets the user overwrite the previous value in one go.
    ''' </summary>
    Private Sub DateTimeTextBox_Enter(ByVal sender As Object, e As EventArgs) Handles Me.Enter
        Try
            SelectText()
        Catch ex As Exception
            ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub DateTimeTextBox_LostFocus(ByVal sender As Object, e As EventArgs) Handles Me.LostFocus
        Try
            If Me.Text.Trim = "" AndAlso AllowNullValue Then Exit Sub
            ' Rewrites whatever was typed into the fixed layout, for example "930 150324" becomes
            ' "09:30 15/03/2024" followed by the weekday name.
            Me.SetTextFromString(Me.Text)
        Catch ex As Exception
            ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SelectText()
        Try
            MyBase.SelectAll()
        Catch ex As Exception
            ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#Region " Format Time "
    Private Function TimeEntryContainsAMPM(ByVal sText As String) As Boolean
        TimeEntryContainsAMPM = False
        Exit Function

    End Function
    Private Function GetDateFromString(ByVal sText As String) As String
        GetDateFromString = ""
    End Function

    ''' <summary>
    ''' Returns the date part as dd/MM/yyyy plus the weekday name; any input that cannot form a
    ''' valid date keeps the value built from today on the first line.
    ''' </summary>
    Private Function GetDate(sText As String) As String
        GetDate = Now.ToString("dd/MM/yyyy ddddd")
        Try

            Dim sDate As String = ""
            Dim sMonth As String = ""
            Dim sYear As String = ""
            Dim lDate As Integer
            Dim lMonth As Integer
            Dim lYear As Integer

            ' Collapsing runs of spaces makes Split(" ")(1) below pick the token after the time
            ' rather than an empty string.
            While sText.Contains("  ")
                sText = sText.Replace("  ", " ")
            End While

            If sText.Contains(" ") Then
                sText = sText.Split(" ")(1)
            ElseIf TimeEntryContainsAMPM(sText) Then
                sText = Mid(sText, 6)
            Else
                ' Without a space the first four characters are taken as the HHmm time, so
                ' "0930150324" leaves "150324" for the date.
                sText = Mid(sText, 5)
            End If

            sText = sText.Trim
            ' Committed text carries the current culture's date separator, read here as a slash.
            sText = sText.Replace(Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator, "/")

            If sText.Contains("/") Then
                ' Two or more separators split as day/month/year; a single separator does not
                ' count as a full date and falls through to the digit rules.
                If sText.Count(Function(character) character = "/") > 1 Then
                    sDate = sText.Split("/")(0)
                    sMonth = sText.Split("/")(1)
                    sYear = sText.Split("/")(2)
                    GoTo skipover

                End If

            End If


            ' Digit-only dates: a leading 0 reads ddMMyy unless there are 4 or 8 or more
            ' characters, 8 or more characters read ddMMyyyy, and 5 to 7 read ddMMyy. Four
            ' characters read ddMM in the current year, and 2 or 3 read only the day in the current
            ' month and year. Shorter text leaves the day at 0, which returns today.
            If sText.StartsWith("0") AndAlso sText.Length <> 4 AndAlso sText.Length < 8 Then
                sDate = Strings.Left(sText, 2)
                sMonth = Mid(sText, 3, 2)
                sYear = Mid(sText, 5, 2)
            ElseIf sText.Length > 7 Then
                sDate = Strings.Left(sText, 2)
                sMonth = Mid(sText, 3, 2)
                sYear = Mid(sText, 5, 4)
            ElseIf sText.Length > 4 Then
                ' For example "150324" gives day 15, month 03 and year 24.
                sDate = Strings.Left(sText, 2)
                sMonth = Mid(sText, 3, 2)
                sYear = Mid(sText, 5, 2)
            ElseIf sText.Length > 3 Then
                sDate = Strings.Left(sText, 2)
                sMonth = Mid(sText, 3, 2)
                sYear = Now.Year.ToString
            ElseIf sText.Length > 1 Then
                sDate = Strings.Left(sText, 2)
                sMonth = Now.Month.ToString
                sYear = Now.Year.ToString
            End If
skipover:

            ' Val reads leading digits and gives 0 for empty or non-numeric parts, which the day
            ' and month checks below reject.
            lDate = Val(sDate)
            lMonth = Val(sMonth)
            lYear = Val(sYear)

            If lDate < 1 Then Exit Function
            If lMonth > 12 OrElse lMonth < 1 Then Exit Function
            ' A year of 0 is kept only when the current year's last three digits are zero; in 2025
            ' Mid gives "025", which is 25, so "00" returns today.
            If lYear < 1 Then '00
                If Val(Mid(Now.Year.ToString, 2, 3)) <> 0 Then Exit Function
            End If
            ' Two-digit years take the current thousands: in 2025 the leading 2 adds 2000, so 24
            ' becomes 2024.
            If lYear < 100 AndAlso lYear >= 0 Then '99,
                lYear += (Val(Now.Year.ToString.Substring(0, 1)) * 1000)
            End If
            If lYear < 1 Then Exit Function
            ' Days past the end of the month return today, for example day 31 with month 04, since
            ' April has 30 days.
            If lDate > Date.DaysInMonth(lYear, lMonth) Then Exit Function

            GetDate = New Date(lYear, lMonth, lDate).ToString("dd/MM/yyyy dddd")

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ''' <summary>
    ''' Returns the time part as HH:mm; blank input or an exception keeps the current time, and an
    ''' hour above 23 or a minute above 59 becomes 00.
    ''' </summary>
    Private Function GetTime(ByVal sText As String) As String
        GetTime = Now.ToString("HH':'mm")
        Try

            Dim sTime As String = ""
            Dim sHour As String = ""
            Dim sMinute As String = ""
            Dim lHour As Integer
            Dim lMinute As Integer

            sText = sText.Trim
            If sText = "" Then Exit Function

            ' With a space the time is the first token; without one, at most the first five
            ' characters are used, enough for "HH:mm".
            If sText.Contains(" ") Then
                sTime = sText.Split(" ")(0)
            Else
                sTime = Strings.Left(sText, 5)
            End If

            ' An A or P marker after the first character is cut off together with everything after
            ' it, and the digits before it are used unchanged, so "9:30pm" gives "9:30p", then
            ' "9:30", then 09:30.
            If sTime.ToUpper.IndexOf("A") > 0 OrElse sTime.ToUpper.IndexOf("P") > 0 Then
                If sTime.ToUpper.Contains("A") AndAlso sTime.ToUpper.IndexOf("A") > 2 AndAlso sTime.ToUpper.Contains("P") AndAlso sTime.ToUpper.IndexOf("P") > 2 Then
                    If sTime.ToUpper.IndexOf("A") < sTime.ToUpper.IndexOf("P") Then
                        sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("A"))
                    Else
                        sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("P"))
                    End If
                ElseIf sTime.ToUpper.Contains("A") AndAlso sTime.ToUpper.IndexOf("A") > 2 Then
                    sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("A"))
                ElseIf sTime.ToUpper.Contains("P") AndAlso sTime.ToUpper.IndexOf("P") > 2 Then
                    sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("P"))
                ElseIf sTime.ToUpper.IndexOf("A") > 0 AndAlso sTime.ToUpper.IndexOf("P") > 0 Then
                    If sTime.ToUpper.IndexOf("A") < sTime.ToUpper.IndexOf("P") Then
                        sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("A"))
                    Else
                        sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("P"))
                    End If
                ElseIf sTime.ToUpper.IndexOf("A") > 0 Then
                    sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("A"))
                ElseIf sTime.ToUpper.IndexOf("P") > 0 Then
                    sTime = Strings.Left(sTime, sTime.ToUpper.IndexOf("P"))
                End If
            End If

            ' A colon splits hour and minute directly; otherwise the length decides, so "1745"
            ' gives 17:45, "0915" gives 09:15 and "930" gives 09:30.
            If sTime.Contains(":") Then
                sHour = sTime.Split(":")(0)
                sMinute = sTime.Split(":")(1)
            ElseIf sTime.StartsWith("0") Then
                sHour = Strings.Left(sTime, 2)
                sMinute = Mid(sTime, 3, 2)
            ElseIf sTime.Length > 3 Then
                sHour = Strings.Left(sTime, 2)
                sMinute = Mid(sTime, 3, 2)
            ElseIf sTime.Length = 3 Then
                sHour = Strings.Left(sTime, 1)
                sMinute = Mid(sTime, 2, 2)
            ElseIf sTime.Length > 1 Then
                ' Two characters are read as an hour alone, so "25" becomes hour 25, which the
                ' range check below resets to 00.
                sHour = Strings.Left(sTime, 2)
                sMinute = 0
            Else
                sHour = Strings.Left(sTime, 1)
                sMinute = Mid(sTime, 2, 2)
            End If

            lHour = Val(sHour)
            lMinute = Val(sMinute)

            If lHour < 0 OrElse lHour > 23 Then
                lHour = 0
            End If

            If lMinute < 0 OrElse lMinute > 59 Then
                lMinute = 0
            End If

            GetTime = lHour.ToString("00") & ":" & lMinute.ToString("00")

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Both parsers receive the same trimmed text, and the result is the time, a space and then the
    ''' date, the exact layout that GetValue parses.
    ''' </summary>
    Private Sub SetTextFromString(Optional ByVal sDateTimeString As String = "")
        Try

            Dim sDate As String = ""
            Dim sTime As String = ""

            sDateTimeString = sDateTimeString.Trim

            sTime = GetTime(sDateTimeString)
            sDate = GetDate(sDateTimeString)

            Me.Text = sTime & " " & sDate

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub SetCurrentTimeToText()
        Try

            ' With no argument an empty string is passed, so GetTime and GetDate both fall back to
            ' the current time and today.
            Me.SetTextFromString()

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Parses the displayed text in the layout written by SetTextFromString, using the current
    ''' culture. Text that does not match, such as blank text kept by AllowNullValue, returns an
    ''' unset DateTime of 0001-01-01 00:00.
    ''' </summary>
    Public Function GetValue() As DateTime
        GetValue = New DateTime
        Try

            Dim dtTempTime As New DateTime

            If DateTime.TryParseExact(Me.Text, "HH':'mm dd/MM/yyyy dddd", System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.AssumeLocal, dtTempTime) Then
                Return dtTempTime
            Else : Return New DateTime
            End If

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Function GetDateOnly() As Date
        Try

            ' Keeps only the calendar date of GetValue, so an unparsed box gives 0001-01-01.
            Return Me.GetValue.Date

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Copies only hour, minute and second from GetValue onto the unset date 0001-01-01, so the
    ''' result carries a time of day and no real calendar date.
    ''' </summary>
    Public Function GetTimeOnly() As Date
        GetTimeOnly = New DateTime
        Try
            Dim dtTime As DateTime = Me.GetValue()

            GetTimeOnly = GetTimeOnly.AddHours(dtTime.Hour)
            GetTimeOnly = GetTimeOnly.AddMinutes(dtTime.Minute)
            GetTimeOnly = GetTimeOnly.AddSeconds(dtTime.Second)

        Catch ex As Exception
            Me.ConnectionObject.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
