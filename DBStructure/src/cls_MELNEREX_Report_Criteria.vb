' Turns one stored report criterion into a SQL WHERE fragment through the read-only FilterString
' property. FilterString first maps SqlDataType to an overall data type. It then either builds a
' value list for feedback searches or dispatches to the number, text or date generator, which emit
' bracketed-column SQL based on SearchTypeEnum. Every generator returns an empty string when the
' settings cannot form a filter, and it reports exceptions to the connection's handler. All of
' this uses _typConnection, which only the one-argument constructor sets.
Imports System.Globalization
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

<cls_Sync.Table("MELNEREX_Report_Criteria", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_MELNEREX_Report_Criteria
    Inherits cls_Sync

#Region "Members"
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, DependantClass:="cls_MELNEREX_Report", GUIDLookupTable:="MELNEREX_Report")>
    Public MELNEREXReportID As Long
    <cls_Sync.Field(sync:=True)>
    Public IsMainCriteria As YesNoType = YesNoType.No
    <cls_Sync.Field(sync:=True)>
    Public FieldAlias As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public SearchTypeEnum As enumSearchType = enumSearchType.Equal
    <cls_Sync.Field(sync:=True)>
    Public SearchString As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public RangeFrom As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public RangeTo As String = ""
    <cls_Sync.Field(sync:=True)>
    Public UseFromDate As YesNoType = YesNoType.No
    <cls_Sync.Field(sync:=True)>
    Public DateFrom As Date
    <cls_Sync.Field(sync:=True)>
    Public UseToDate As YesNoType = YesNoType.No
    <cls_Sync.Field(sync:=True)>
    Public DateTo As Date
    <cls_Sync.Field(Sync:=False)>
    Public SqlDataType As enumSQLDataType = enumSQLDataType.Text255
    <cls_Sync.Field(Sync:=True)>
    Public AdvancedSearchType As enumAdvancedSearchType = enumAdvancedSearchType.Criteria

    ''' <summary>
    ''' Supplies dbcConnector for Date2SQL/Str2SQL formatting and chlHandler for error reporting to
    ''' every method here.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Private _typConnection As IConnectionVars

#End Region

#Region "Constructor"
    Public Sub New(typConnection As IConnectionVars)
        Try
            Me._typConnection = typConnection

        Catch ex As Exception
            ' Uses the parameter rather than the field, so reporting works even if the assignment
            ' above failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Leaves _typConnection as Nothing. FilterString and all three generators dereference it.
    ''' </summary>
    Public Sub New()
        'used for serialization
    End Sub

#End Region

#Region "FilterString"
    ''' <summary>
    ''' Gives an empty string for Blob columns, for feedback searches with no SearchString, and for
    ''' any AdvancedSearchType other than the two handled here.
    ''' </summary>
    Public ReadOnly Property FilterString As String
        Get
            Dim tmpReturn As String = String.Empty
            ' Sits outside the Try, so an exception from the type lookup reaches the caller
            ' instead of the error handler.
            Dim tmpOverallDatatype As enumOverallDataType = clsMELNEREX_Builder_Field.GetOverallTypeFromSQLType(SqlDataType, _typConnection)

            Try
                Select Case AdvancedSearchType
                    Case enumAdvancedSearchType.Criteria

                        Select Case tmpOverallDatatype
                            Case enumOverallDataType.Number
                                tmpReturn = GenerateNumberFilter()

                            Case enumOverallDataType.Text
                                tmpReturn = GenerateTextFilter()

                            Case enumOverallDataType.Date
                                tmpReturn = GenerateDateFilter()

                            Case enumOverallDataType.Blob
                                'not yet supported
                                Return tmpReturn

                        End Select

                    Case enumAdvancedSearchType.Feedback
                        ' Feedback values are used exactly as given. For example, SearchString
                        ' "3,7" with FieldAlias "Status" gives "[Status] IN (3,7) ". The list must
                        ' therefore already be valid SQL literals for the column.
                        If SearchString = "" Then Return tmpReturn
                        Select Case tmpOverallDatatype
                            Case enumOverallDataType.Number,
                             enumOverallDataType.Date,
                             enumOverallDataType.Text

                                tmpReturn = "[" & FieldAlias & "] IN ("
                                tmpReturn &= SearchString & ") "
                        End Select

                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            End Try

            Return tmpReturn

        End Get
    End Property

    Private Function GenerateDateFilter() As String
        Dim tmpReturn As String = String.Empty

        Try
            ' Only the IN-list types need SearchString. Every other date type builds its filter
            ' from dates or GETDATE alone.
            If SearchString = "" AndAlso
               (SearchTypeEnum = enumSearchType.DateIsIn OrElse
                SearchTypeEnum = enumSearchType.DateIsNotIn) Then Return tmpReturn

            ' DATEDIFF counts whole days from day 0 and DATEADD adds them back, which strips the
            ' time of day. The two values are today's midnight and tomorrow's midnight. A
            ' half-open range between them matches every time of day today.
            Dim tmpSQLCurrentDate As String = " DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) " 'Must be Date

            Dim tmpSQLCurrentDate_plus_1Day As String = " DATEADD(dd, 1, DATEDIFF(dd, 0, GETDATE())) " 'Must be Date

            ' DateFrom is truncated to its midnight, and DateTo is moved to the following
            ' midnight. The "<" test below therefore still includes rows late on the DateTo day.
            Dim tmpSQLDateFrom As String = " DATEADD(dd, 0, DATEDIFF(dd, 0, " & _typConnection.dbcConnector.Date2SQL(DateFrom) & ")) "
            Dim tmpSQLDateTo As String = " DATEADD(dd, 1, DATEDIFF(dd, 0, " & _typConnection.dbcConnector.Date2SQL(DateTo) & ")) "

            Select Case SearchTypeEnum
                ' Either bound can be omitted. With both Use flags set to No, the result is an
                ' empty string and no filter is applied.
                Case enumSearchType.DateRangeIsBetween

                    If UseFromDate <> YesNoType.No Then tmpReturn = "[" & FieldAlias & "] >= " & tmpSQLDateFrom
                    If UseToDate <> YesNoType.No Then
                        If tmpReturn <> "" Then tmpReturn &= " AND "
                        tmpReturn &= "[" & FieldAlias & "] < " & tmpSQLDateTo
                    End If

                Case enumSearchType.DateRangeIsNotBetween

                    ' The complement of the between case: before the from-day OR on/after the day
                    ' after the to-day.
                    If UseFromDate <> YesNoType.No Then tmpReturn = "[" & FieldAlias & "] < " & tmpSQLDateFrom
                    If UseToDate <> YesNoType.No Then
                        If tmpReturn <> "" Then tmpReturn &= " OR "
                        tmpReturn &= "[" & FieldAlias & "] >= " & tmpSQLDateTo
                    End If

                Case enumSearchType.DateIsToday
                    tmpReturn = " ([" & FieldAlias & "] >= " & tmpSQLCurrentDate & " AND [" & FieldAlias & "] < " & tmpSQLCurrentDate_plus_1Day & ") "

                Case enumSearchType.DateIsYesterday
                    ' Shifts both of today's bounds back one day, keeping the half-open form.
                    tmpReturn = " ([" & FieldAlias & "] >= DATEADD(day, -1, " & tmpSQLCurrentDate & ") AND  [" & FieldAlias & "] < DATEADD(day, -1, " & tmpSQLCurrentDate_plus_1Day & ")) "

                Case enumSearchType.DateIsTomorrow
                    tmpReturn = " ([" & FieldAlias & "] >= DATEADD(day, 1, " & tmpSQLCurrentDate & ") AND [" & FieldAlias & "] < DATEADD(day, 1, " & tmpSQLCurrentDate_plus_1Day & ")) "
                Case enumSearchType.DateIsThisMonth
                    ' Compares month and year parts separately, so rows from the same month of
                    ' other years are excluded.
                    tmpReturn = " (MONTH([" & FieldAlias & "]) = MONTH(GETDATE())  AND YEAR([" & FieldAlias & "]) = YEAR(GETDATE())) "

                Case enumSearchType.DateIsLastWeek
                    ' Runs from midnight seven days ago through tomorrow's midnight inclusive
                    ' ("<="), so today is included.
                    tmpReturn = " ([" & FieldAlias & "] >= DATEADD(day, -7, " & tmpSQLCurrentDate & ") AND [" & FieldAlias & "] <= " & tmpSQLCurrentDate_plus_1Day & ") "

                Case enumSearchType.DateIsLastMonth
                    tmpReturn = " (MONTH([" & FieldAlias & "]) = MONTH(DATEADD(month, -1, GETDATE())) AND YEAR([" & FieldAlias & "]) = YEAR(DATEADD(month, -1, GETDATE()))) "

                Case enumSearchType.DateIsLastYear
                    tmpReturn = " (YEAR([" & FieldAlias & "]) = YEAR(DATEADD(year,-1,GETDATE()))) "

                Case enumSearchType.DateIsThisYear
                    tmpReturn = " (YEAR([" & FieldAlias & "]) = YEAR(GETDATE())) "

                Case enumSearchType.DateIsNull
                    ' Converting to varchar and mapping NULL to '' makes this test true only for
                    ' NULL. A non-null date never converts to an empty string.
                    tmpReturn = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') = '' "

                Case enumSearchType.DateNotNull
                    tmpReturn = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') <> '' "

                Case enumSearchType.DateIsIn, enumSearchType.DateIsNotIn
                    Dim tmpSearchString As String = String.Empty
                    ' Each piece goes through Date.TryParse with the current culture. Unparseable
                    ' pieces are silently skipped. If none parse, tmpSearchString stays empty and
                    ' no filter is produced.
                    For Each tmpDate As String In SearchString.Split(",").ToList
                        Dim tmpNewDate As Date
                        If Date.TryParse(tmpDate, tmpNewDate) Then
                            If tmpSearchString <> "" Then tmpSearchString &= ","
                            tmpSearchString &= _typConnection.dbcConnector.Date2SQL(tmpNewDate)
                        End If
                    Next

                    If tmpSearchString <> "" Then
                        If SearchTypeEnum = enumSearchType.DateIsIn Then
                            tmpReturn = "[" & FieldAlias & "] IN (" & tmpSearchString & ") "
                        Else
                            tmpReturn = "[" & FieldAlias & "] NOT IN (" & tmpSearchString & ") "
                        End If

                    End If
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return tmpReturn
    End Function

    Private Function GenerateTextFilter() As String
        Dim tmpReturn As String = String.Empty

        Try
            ' An empty SearchString is only acceptable for the null/not-null tests.
            If SearchString = "" AndAlso
               SearchTypeEnum <> enumSearchType.TextIsNull AndAlso
               SearchTypeEnum <> enumSearchType.TextNotNull Then Return tmpReturn

            Select Case SearchTypeEnum
                Case enumSearchType.TextContains
                    ' The wildcards are added before Str2SQL, so the whole pattern, including the
                    ' % signs, is quoted as one literal.
                    tmpReturn = "[" & FieldAlias & "] LIKE " & _typConnection.dbcConnector.Str2SQL("%" & SearchString & "%") & " "

                Case enumSearchType.TextContainsNot
                    tmpReturn = "[" & FieldAlias & "] NOT LIKE " & _typConnection.dbcConnector.Str2SQL("%" & SearchString & "%") & " "

                Case enumSearchType.TextEquals
                    tmpReturn = "[" & FieldAlias & "] = " & _typConnection.dbcConnector.Str2SQL(SearchString)

                Case enumSearchType.TextEqualsNot
                    tmpReturn = "[" & FieldAlias & "] <> " & _typConnection.dbcConnector.Str2SQL(SearchString)

                Case enumSearchType.TextStartsWith
                    tmpReturn = "[" & FieldAlias & "] LIKE " & _typConnection.dbcConnector.Str2SQL(SearchString & "%") & " "

                Case enumSearchType.TextEndsWith
                    tmpReturn = "[" & FieldAlias & "] LIKE " & _typConnection.dbcConnector.Str2SQL("%" & SearchString) & " "

                Case enumSearchType.TextIsIn, enumSearchType.TextIsNotIn
                    Dim tmpSearchString As String = String.Empty
                    ' Every piece is quoted separately by Str2SQL and none are dropped. For
                    ' example, "a,b" becomes IN ('a','b') provided Str2SQL uses single quotes.
                    For Each tmpVal As String In SearchString.Split(",").ToList
                        If tmpSearchString <> "" Then tmpSearchString &= ","
                        tmpSearchString &= _typConnection.dbcConnector.Str2SQL(tmpVal)
                    Next

                    If SearchTypeEnum = enumSearchType.TextIsIn Then
                        tmpReturn = "[" & FieldAlias & "] IN (" & tmpSearchString & ") "
                    Else
                        tmpReturn = "[" & FieldAlias & "] NOT IN (" & tmpSearchString & ") "
                    End If

                Case enumSearchType.TextIsNull
                    tmpReturn = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') = '' "

                Case enumSearchType.TextNotNull
                    tmpReturn = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') <> '' "

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return tmpReturn
    End Function

    Private Function GenerateNumberFilter() As String
        Dim tmpReturn As String = String.Empty

        Try
            ' The range types read RangeFrom/RangeTo and the null tests read nothing, so only
            ' these four types may have an empty SearchString.
            If SearchString = "" AndAlso
               SearchTypeEnum <> enumSearchType.NumberRangeIsBetween AndAlso
               SearchTypeEnum <> enumSearchType.NumberRangeIsNotBetween AndAlso
               SearchTypeEnum <> enumSearchType.NumberIsNull AndAlso
               SearchTypeEnum <> enumSearchType.NumberNotNull Then Return tmpReturn

            ' This check is what allows the SearchString concatenations below to go in unquoted.
            ' For example, "1, 2.5" passes, while "1;2" returns an empty filter.
            If SearchString <> "" AndAlso Not IsNumberList(SearchString) Then Return tmpReturn

            Select Case SearchTypeEnum
                Case enumSearchType.NumberEquals
                    tmpReturn = "[" & FieldAlias & "] = " & SearchString

                Case enumSearchType.NumberEqualsNot
                    tmpReturn = "[" & FieldAlias & "] <> " & SearchString

                Case enumSearchType.NumberIsGreaterThan
                    tmpReturn = "[" & FieldAlias & "] > " & SearchString

                Case enumSearchType.NumberIsGreaterOrEqual
                    tmpReturn = "[" & FieldAlias & "] >= " & SearchString

                Case enumSearchType.NumberIsLessThan
                    tmpReturn = "[" & FieldAlias & "] < " & SearchString

                Case enumSearchType.NumberIsLessOrEqual
                    tmpReturn = "[" & FieldAlias & "] <= " & SearchString

                Case enumSearchType.NumberIsIn
                    tmpReturn = "[" & FieldAlias & "] IN (" & SearchString & ") "

                Case enumSearchType.NumberIsNotIn
                    tmpReturn = "[" & FieldAlias & "] NOT IN (" & SearchString & ") "

                Case enumSearchType.NumberIsNull
                    tmpReturn = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') = ''"

                Case enumSearchType.NumberNotNull
                    tmpReturn = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') <> ''"

            End Select

            ' Runs after the operator Select. For the two range types it replaces tmpReturn, and
            ' Case Else keeps the earlier result for all other types. If a range value is not
            ' numeric, the method returns whatever the first Select produced.
            If RangeFrom <> "" Or RangeTo <> "" Then
                ' Assigning 0 to a String field stores "0". Reading FilterString therefore changes
                ' these public fields. For example, RangeFrom "5" with an empty RangeTo turns
                ' RangeTo into "0".
                If RangeFrom = "" Then RangeFrom = 0
                If RangeTo = "" Then RangeTo = 0

                If Not IsNumberList(RangeFrom) OrElse Not IsNumberList(RangeTo) Then Return tmpReturn

                Select Case SearchTypeEnum
                    Case enumSearchType.NumberRangeIsBetween
                        ' Inclusive at both ends. For example, RangeFrom "10", RangeTo "20",
                        ' FieldAlias "Qty" gives " ([Qty] <= 20 AND [Qty] >= 10) ".
                        tmpReturn = " ([" & FieldAlias & "] <= " & RangeTo & " AND [" & FieldAlias & "] >= " & RangeFrom & ") "

                    Case enumSearchType.NumberRangeIsNotBetween
                        ' The strict complement of the inclusive between above, so the boundary
                        ' values 10 and 20 themselves are excluded.
                        tmpReturn = " ([" & FieldAlias & "] > " & RangeTo & " OR [" & FieldAlias & "] < " & RangeFrom & ") "

                    Case Else
                        Exit Select
                End Select

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return tmpReturn
    End Function

    ''' <summary>
    ''' Splits on commas and parses each trimmed piece as an invariant-culture Decimal, so "." is
    ''' the only decimal separator. An empty piece fails: "1,,2" and a trailing comma both return
    ''' False. "-3.5" passes, and "1e3" fails because NumberStyles.Number allows no exponent.
    ''' </summary>
    Private Shared Function IsNumberList(value As String) As Boolean
        Dim tmpNumber As Decimal
        For Each tmpVal As String In value.Split(",")
            If Not Decimal.TryParse(tmpVal.Trim, NumberStyles.Number, CultureInfo.InvariantCulture, tmpNumber) Then Return False
        Next
        Return True
    End Function

#End Region

#Region "Classes"
    ''' <summary>
    ''' Describes one selectable search type: its code and description, a tooltip per data type, and
    ''' flags for which data types it applies to.
    ''' </summary>
    Public Class CriteriaSearchType
        Public Code As String
        Public Description As String
        Public TextTooltip As String
        Public NumberTooltip As String
        Public DateTooltip As String
        Public AppliesToText As Boolean
        Public AppliesToNumber As Boolean
        Public AppliesToDate As Boolean
        Public SearchTypeEnum As enumSearchType = enumSearchType.Equal

        ''' <summary>
        ''' A Number or Date tooltip that is empty or Nothing (VB treats both as equal to "") falls
        ''' back to TextTooltip. Any other data type, such as Blob, returns Nothing.
        ''' </summary>
        Public Function GetToolTipText(eval As enumOverallDataType) As String
            Select Case eval
                Case enumOverallDataType.Text
                    Return TextTooltip

                Case enumOverallDataType.Number
                    If NumberTooltip = "" Then Return TextTooltip
                    Return NumberTooltip

                Case enumOverallDataType.Date
                    If DateTooltip = "" Then Return TextTooltip
                    Return DateTooltip

            End Select

            Return Nothing
        End Function
    End Class
#End Region
End Class
