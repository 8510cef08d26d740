' Shared helpers for comparing, shifting and formatting dates, counting working days against a
' client preference and the unavailable-date table, formatting numbers, running a SQL batch as one
' transaction and deciding whether a deadlocked transaction should be resubmitted. Most methods
' catch their own exceptions, pass them to typConnection.chlHandler.Err_Handler and then return a
' fallback value. CompleteTransaction begins, executes and commits or rolls back through
' typConnection.dbcConnector, leaving any failure on the connector. ShouldRetryDeadlock reads that
' stored error, so it is meant to be called after a failed transaction and before the error is
' cleared elsewhere.
Option Explicit On

Imports System.Data.OleDb
Imports System.IO
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Data.Common
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Windows.Forms

Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Tests whether first date is less than the second date using the specified interval.
    ''' </summary>
    Public Shared Function DateLessThan(ByVal dtp1 As Date, ByVal dtp2 As Date, ByVal typConnection As IConnectionVars, Optional ByVal dTest As DateInterval = DateInterval.Minute) As Boolean
        Dim bResult = False
        Try
            ' Stripping the seconds compares whole minutes: 10:05:10 against 10:05:50 both become
            ' 10:05:00, the difference is 0 and the result is False, while 10:05:59 against
            ' 10:06:00 become 10:05:00 and 10:06:00, the difference is 1 and the result is True.
            If dTest = DateInterval.Minute Then
                dtp1 = dtp1.AddSeconds(-1 * dtp1.Second)
                dtp2 = dtp2.AddSeconds(-1 * dtp2.Second)
            End If
            ' DateDiff returns dtp2 minus dtp1 in the given interval, so the result is True when
            ' dtp1 falls before dtp2.
            If DateDiff(dTest, dtp1, dtp2) > 0 Then bResult = True
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Equal dates, a later first date and any caught exception all give False.
        Return bResult
    End Function

    ''' <summary>
    ''' Returns midnight (00:00:00) for specified date.
    ''' </summary>
    Public Shared Function DateStartofDay(ByVal dte1 As Date, ByVal typConnection As IConnectionVars) As Date
        Try
            ' The time of day is dropped and the year, month and day are kept, so any time on that
            ' day compares at or after this value.
            Return New DateTime(dte1.Year, dte1.Month, dte1.Day, 0, 0, 0)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one second to midnight (23:59:59) for specified date.
    ''' </summary>
    Public Shared Function DateEndofDay(ByVal dte1 As Date, ByVal typConnection As IConnectionVars) As Date
        Try
            ' The milliseconds are zero, so a time later than 23:59:59.000 on the same day
            ' compares greater than this value.
            Return New DateTime(dte1.Year, dte1.Month, dte1.Day, 23, 59, 59)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This Function is to either get a date in ddMMyy format or justt the month and date in MMdd 
    ''' </summary>
    Public Shared Function GetDateFormat(ByVal dteDate As Date, ByVal typConnection As IConnectionVars, Optional ByVal sFormat As String = "ddMMyy") As String
        Dim sDate As String = ""

        Try
            ' sFormat is a .NET custom format: the default ddMMyy gives two-digit day, two-digit
            ' month and the last two year digits, six characters in all; on an invalid format the
            ' empty string is returned after the error is reported.
            sDate = Format(dteDate, sFormat)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sDate
    End Function

    ''' <summary>
    ''' If the date value sent in is equal to New DateStamp then return blank string otherwise return the date formatted with the format string.
    ''' </summary>
    Public Shared Function ConvertDateToBlankIfNewDateOrFormattedToFormatStringOtherWise(ByVal dteDate As Date, ByVal typConnection As IConnectionVars, Optional ByVal sFormat As String = "dd/MM/yyyy") As String

        Dim sDate As String = ""

        Try
            ' Nothing for a Date is its default value (DateTime.MinValue), so an unset date gives
            ' an empty string instead of a formatted year-one date.
            If Not dteDate = Nothing Then
                sDate = GetDateFormat(dteDate, typConnection, sFormat)
            Else
                sDate = ""
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sDate
    End Function

    ''' <summary>
    '''  Returns a Date that is X working days on from a starting Date – weekends/non-working days are skipped.
    ''' </summary>
    Public Shared Function AddWorkingDays(ByVal dteDate As Date, ByVal iDaysToAdd As Integer, ByVal typConnection As IConnectionVars) As Date

        Dim dteNewDateTime As Date
        Dim iDayPlus As Integer
        Dim bExcludeWeekends As Boolean = False

        ' The weekend preference is read once per call and applies to every step of the loop
        ' below.
        bExcludeWeekends = CBool(clsClientPreferences.GetClientPrefYesNo("CN_EXCLUDE_WEEKENDS_FOR_DELIVERY_DAY", typConnection, YesNoType.enNO))

        dteNewDateTime = dteDate
        ' Math.Sign gives +1 or -1, so a negative count walks backwards; a zero count runs the
        ' loop no times and returns the starting date unchanged, and the starting date itself is
        ' never checked.
        iDayPlus = Math.Sign(iDaysToAdd)
        ' Each pass moves to the next usable day: with weekends excluded, Friday plus one lands on
        ' Saturday, skips to Monday and, if Monday is an unavailable date, moves on to Tuesday;
        ' Monday minus one walks back through Sunday and Saturday to Friday.
        For iLoop As Integer = 0 To Math.Abs(iDaysToAdd) - 1

            dteNewDateTime = dteNewDateTime.AddDays(iDayPlus)
            If bExcludeWeekends Then
                'If Unavailable Days are being considered, function should check against Unavailable Dates also.
                'Module clsCommonFunctions is a DLL Referenced Key file hence it cannot create an instance of clsInq_Enquiry.
                While dteNewDateTime.DayOfWeek = DayOfWeek.Saturday Or dteNewDateTime.DayOfWeek = DayOfWeek.Sunday
                    dteNewDateTime = dteNewDateTime.AddDays(iDayPlus)
                End While
            End If

            ' A date found unavailable moves on one day at a time, and each further day is
            ' re-checked for a weekend and for being unavailable.
            While clsUnavailableDates.Get_UnavailableDateCount(dteNewDateTime, e_UnavailableDateType.AllDefinedUnavailableDates, 0, 0, 0, 0, typConnection) <> 0 OrElse (bExcludeWeekends AndAlso (dteNewDateTime.DayOfWeek = DayOfWeek.Saturday Or dteNewDateTime.DayOfWeek = DayOfWeek.Sunday))
                dteNewDateTime = dteNewDateTime.AddDays(iDayPlus)
            End While
        Next

        Return dteNewDateTime
    End Function

    ''' <summary>
    ''' The count is negated and passed on, so all the weekend and unavailable-date skipping runs
    ''' backwards through AddWorkingDays.
    ''' </summary>
    Public Shared Function SubtractWorkingDays(ByVal dteDate As Date, ByVal iDaysToSubtract As Integer, ByVal typConnection As IConnectionVars) As Date
        Return AddWorkingDays(dteDate, 0 - iDaysToSubtract, typConnection)
    End Function

    ''' <summary>
    '''    Used when creating an activity in Quote and for Watchdogs.
    '''    The function will calculate the next date based on the required interval.
    ''' </summary>
    Public Shared Function GetIntervalDate(ByVal dteFromDate As Date, ByVal iInterval As EnumIntervalType, ByVal iIntervalMultiple As Integer, ByVal typConnection As IConnectionVars) As Date

        Try
            ' iIntervalMultiple may be negative to move backwards; Weeks is turned into days, so a
            ' multiple of 2 adds 14 days.
            Select Case iInterval
                Case EnumIntervalType.Days
                    Return dteFromDate.AddDays(iIntervalMultiple)
                Case EnumIntervalType.Weeks
                    Return dteFromDate.AddDays(7 * iIntervalMultiple)
                Case EnumIntervalType.Months
                    ' AddMonths keeps the day where it can and clamps to the month's last day
                    ' otherwise, so the 31st plus one month in a 30-day month lands on the 30th.
                    Return dteFromDate.AddMonths(iIntervalMultiple)
                Case EnumIntervalType.Years
                    Return dteFromDate.AddYears(iIntervalMultiple)
                ' An interval type not listed here leaves the date unchanged, as does any
                ' exception such as going past the Date range.
                Case Else
                    Return dteFromDate
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return dteFromDate
        End Try

    End Function

    Public Shared Function GetDayOfWeekFromString(ByVal sDayOfWeek As String, ByVal typConnection As IConnectionVars) As DayOfWeek

        Try
            ' ToLower makes the match case-insensitive; a Nothing string throws here and ends in
            ' the catch, which also returns Sunday.
            Select Case sDayOfWeek.ToLower
                Case "monday" : Return DayOfWeek.Monday
                Case "tuesday" : Return DayOfWeek.Tuesday
                Case "wednesday" : Return DayOfWeek.Wednesday
                Case "thursday" : Return DayOfWeek.Thursday
                Case "friday" : Return DayOfWeek.Friday
                Case "saturday" : Return DayOfWeek.Saturday
                Case "sunday" : Return DayOfWeek.Sunday
                Case Else
                    'Fall through for erroneous values
                    Return DayOfWeek.Sunday
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return DayOfWeek.Sunday
        End Try

    End Function

    Public Shared Function GetNumberFormat(ByVal decNumber As Decimal, ByVal iDigits As Integer, ByVal iDecimals As Integer, ByVal typConnection As IConnectionVars,
                                           Optional ByVal bShowPoint As Boolean = True) As String
        Dim sNumberString As String = ""

        Try
            ' The pattern is built from zeros so every position is padded: iDigits 3 and iDecimals
            ' 2 give "000.00", and 5.5 is formatted as "005.50".
            Dim sString As String = ""
            'Add No of digits
            For i = 1 To iDigits
                sString &= "0"
            Next

            If iDecimals > 0 Then
                'Add decimal point
                sString &= "."
                For i = 1 To iDecimals
                    sString &= "0"
                Next
            End If
            sNumberString = Format(decNumber, sString)
            If bShowPoint = False Then
                ' Removing the point gives an implied-decimal string, so "005.50" becomes "00550";
                ' a pattern with no decimals has no point to remove.
                sNumberString = Replace(sNumberString, ".", "")
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sNumberString
    End Function

    Public Shared Function CompleteTransaction(ByVal typConnection As IConnectionVars, ByVal sSQL_Queries As String, Optional ByVal htParameters As Hashtable = Nothing) As Boolean

        Dim bReturn As Boolean = False

        Try

            With typConnection.dbcConnector
                ' If the transaction cannot be begun, nothing is executed, nothing is rolled back
                ' and False is returned without a call to the error handler.
                If .BeginTransaction = True Then
                    'Then, spawn the SQL in the SQL Array.
                    bReturn = .ExecTransaction(sSQL_Queries, htParameters)
                    'If Valid Data, do the update.....
                    If bReturn = True Then bReturn = .CommitTransaction

                    'If the transaction is invalid, then rollback.....
                    If bReturn = False Then
                        ' Rollback runs when either the execution or the commit fails, and the
                        ' connector's stored exception is passed to the handler rather than a new
                        ' one.
                        .RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception part way through also rolls back, so a started transaction is not left
            ' open.
            typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bReturn
    End Function

    Public Shared Function IsDeadlock(ByVal exException As Exception, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If exException Is Nothing Then
                Return False
            End If

            ' Only an OleDbException can be reported as a deadlock; any other exception type, and
            ' an OleDbException with no error entries, gives False.
            If TypeOf exException Is OleDb.OleDbException Then

                Dim exOleException As OleDb.OleDbException = CType(exException, OleDb.OleDbException)

                If exOleException.Errors.Count > 0 Then
                    ' Only the native code of the first error entry is compared with 1205.
                    If (exOleException.Errors(0).NativeError = 1205) Then
                        Return True
                    End If
                End If
            End If

            Return False
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    Public Shared Function ShouldRetryDeadlock(ByVal dbcConnector As IDatabaseInterface, ByVal iRetryNumber As Integer, ByVal typConnection As IConnectionVars) As Boolean
        Dim bExitDatabaseTransaction As Boolean
        Try

            If IsDeadlock(dbcConnector.GetErrorException, typConnection) Then
                'Get current function name
                Dim oFirstFrame As StackFrame = New StackFrame(1, False)

                ' Frame 1 is the caller of this method, so the log and message name the method
                ' whose transaction deadlocked.
                Dim sLogMessage As String = ""
                Dim sCurrentFunctionName As String = ""
                'notice the use of the MethodBase class instead of MethodInfo
                sCurrentFunctionName = oFirstFrame.GetMethod().DeclaringType.Name & "." & oFirstFrame.GetMethod().Name

                Dim exException As Exception = dbcConnector.GetErrorException

                ' IsDeadlock has already returned True, which only happens for an OleDbException,
                ' so this cast cannot fail here.
                Dim exOleException As OleDb.OleDbException = CType(exException, OleDb.OleDbException)

                'Get number of retries allowed
                Dim iNumRetries As Integer = CInt(Val(typConnection.prmParameters.GetParamID("SYS_PREFERENCES", SearchParam_Types.Exact, "NUM_RETRIES", SearchParam_SortByTypes.SortByID)))

                'If no value set then default to 1
                If iNumRetries = 0 Then iNumRetries = 1

                ' The stored error is cleared before deciding, so the next attempt starts with no
                ' error left on the connector and a later check is not tripped by this deadlock.
                dbcConnector.ClearErrorException()
                ' A missing or non-numeric NUM_RETRIES gives 0 through Val and becomes 1; with a
                ' limit of 3, an iRetryNumber of 2 still returns True and 3 returns False.
                If iRetryNumber >= iNumRetries Then
                    'Show a message that the maximum number of retries has been reached.
                    typConnection.chlHandler.MLMsg_Handler("MaxRetriesReached", MsgBoxStyle.Exclamation, sCurrentFunctionName)

                    sLogMessage = "Deadlock encountered in " & sCurrentFunctionName & " – maximum number of retries reached, transaction was not successful."
                    If exOleException.Data.Contains("SQL_Statement") Then
                        sLogMessage &= vbNewLine & vbNewLine & "SQL statement was: " & exOleException.Data.Item("SQL_Statement")
                    End If

                    Call typConnection.chlHandler.LogError(sCurrentFunctionName, sLogMessage)

                    bExitDatabaseTransaction = False
                    Return bExitDatabaseTransaction

                End If
                'Resubmit transaction
                sLogMessage = "Resubmit transaction due to deadlock in " & sCurrentFunctionName & "– if no subsequent error is logged, "
                sLogMessage &= " then it can be assumed the resubmitted transaction was successful."
                ' The failing SQL is added only when it was stored in the exception's Data under
                ' "SQL_Statement".
                If exOleException.Data.Contains("SQL_Statement") Then
                    sLogMessage &= vbNewLine & vbNewLine & "SQL statement was: " & exOleException.Data.Item("SQL_Statement")
                End If
                Call typConnection.chlHandler.LogError(sCurrentFunctionName, sLogMessage)

                ' Random.Next excludes the upper bound, so the pause is 0 to 999 milliseconds,
                ' which spreads out the retries of sessions that deadlocked together.
                System.Threading.Thread.Sleep(GetRandom(0, 1000))
                bExitDatabaseTransaction = True
                Return bExitDatabaseTransaction
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' False is also the answer when the error is not a deadlock and when an exception was
        ' caught, so the caller stops retrying in both cases.
        bExitDatabaseTransaction = False
        Return bExitDatabaseTransaction
    End Function


    Public Shared Function GetRandom(ByVal iMin As Integer, ByVal iMax As Integer) As Integer
        ' A Static local keeps one Random for all calls, so calls in quick succession draw from
        ' one sequence instead of each creating a new, similarly seeded generator; iMax is
        ' exclusive.
        Static Generator As New System.Random
        Return Generator.Next(iMin, iMax)
    End Function

    Public Shared Function IsBrowseKeyPressed(ByVal e As KeyEventArgs, ByVal typConnection As IConnectionVars) As Boolean

        Try
            ' The check is handed to gcmlFunction; if it throws, the error is reported and False
            ' is returned.
            Return gcmlFunction.IsBrowseKeyPressed(e)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    Public Shared Function IsDataEntered(ByVal e As KeyEventArgs, ByVal typConnection As IConnectionVars) As Boolean
        Try
            ' Only Backspace and Delete count as entered data here; every other key, printable
            ' characters included, returns False.
            Select Case e.KeyCode
                Case Keys.Back, Keys.Delete
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' This function changes all the controls on a form to be readonly
    ''' </summary>
    Public Shared Sub ChangeReadonlyForm(ByVal frmForm As Form, ByVal bMakeReadonly As Boolean, ByVal typConnection As IConnectionVars)
        Try
            ' Each control directly in the form's Controls collection is handed to
            ' ChangeReadOnlyObject with the same flag; an exception stops the loop, so later
            ' controls keep their state.
            For Each ctl As Control In frmForm.Controls

                ChangeReadOnlyObject(ctl, bMakeReadonly, typConnection)

            Next

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
