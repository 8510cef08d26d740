' Holds a saved report definition: export options, layout flags, its criteria and columns, plus
' unsynced runtime state such as the linked builder, the criteria search types and a pair of task
' schedules used to detect schedule edits. SQL is built in layers: the builder supplies the field
' list, its own WHERE and its sort clause. GenerateWhere joins each criterion's FilterString with
' the report's AND/OR operator and merges the result with the builder's WHERE. AddWhereToSelect
' places that WHERE inside or after the select, and GetSQLStatement then adds sorting or wraps the
' query for paging. GetRecordCount reuses the same select and WHERE inside a COUNT(*) query.
' _MELNEREXBuilder must be assigned and _typConnection set through the connection constructor
' before SQL is generated; failures go to the connection's error handler, after which methods
' return their current or default value.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports DBConnector
Imports DevExpress.XtraExport
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraReports.UI
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports CommonLibrary
<cls_Sync.Table("MELNEREX_Report", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
<Serializable()>
Public Class cls_MELNEREX_Report
    Inherits cls_Sync

#Region "Members"


    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Builder", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Builder")>
    Public MELNEREXBuilderID As Long

    <cls_Sync.Field(Sync:=True)>
    Public Name As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Description As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public OperatorType As e_OperatorType = e_OperatorType.OperatorAND

    <cls_Sync.Field(Sync:=True, DependantClass:="Param.LANTAVIA_FORMS_TYPE")>
    Public TypeID As Long

    <cls_Sync.Field(Sync:=True)>
    Public IsModified As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public LastUserID As Long

    <cls_Sync.Field(Sync:=True)>
    Public CreatedDate As Date

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public CreatedByID As Long

    <cls_Sync.Field(Sync:=True)>
    Public ExportXLSX As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ExportPDF As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ExportHTML As YesNoType = YesNoType.No

    <cls_Sync.Field(Sync:=True)>
    Public ExportTXT As YesNoType = YesNoType.No


    ''' <summary>
    ''' Backing field for ExportFilePath; the attributes mark the property, not this field, as the
    ''' synced value.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Private _ExportFilePath As String

    <cls_Sync.Field(Sync:=True)>
    Public ExportFileName As String

    <cls_Sync.Field(Sync:=True)>
    Public ExportTXTFieldSeperator As String = ","

    <cls_Sync.Field(Sync:=True)>
    Public ExportFileExtension As String = "csv"


    <cls_Sync.Field(Sync:=True)>
    Public ExportTXTFileIncludesHeaders As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public Active As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public AutoRowHeight As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public FitColumnsToWindow As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public ShowGroupFooters As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public ModuleID As Long


    ''' <summary>
    ''' These lists are not synced as fields of this record; each column row points back to its
    ''' report through its own MELNEREXReportID.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ReportCriteria As List(Of cls_MELNEREX_Report_Criteria) = New List(Of cls_MELNEREX_Report_Criteria)()

    ''' <summary>
    ''' Column rows point back to this report through their own MELNEREXReportID, so the list itself
    ''' is not synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public MELNEREXReportColumns As List(Of cls_MELNEREX_Report_Column) = New List(Of cls_MELNEREX_Report_Column)

    '****Selected criteria objects for this report *External members. Not saved with report*

    <cls_Sync.Field(Sync:=False)>
    Public _MELNEREXBuilder As cls_MELNEREX_Builder

    ''' <summary>
    ''' Filled by LoadCriteriaSearchType in the connection constructor, in the order of the
    ''' parameter table's Numfield2.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public _CriteriaSearchType As List(Of cls_MELNEREX_Report_Criteria.CriteriaSearchType)


    <cls_Sync.Field(Sync:=False)>
    Public _TaskSchedule As LANTAVIA.Entities.cls_TaskSchedule

    ''' <summary>
    ''' Baseline copy compared with _TaskSchedule by IsDirty_Schedule; both must be assigned for
    ''' that comparison to be meaningful.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public _Orig_TaskSchedule As LANTAVIA.Entities.cls_TaskSchedule

    ''' <summary>
    ''' Used by every error handler and by the database calls, so it must be set before any of them
    ''' runs.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Dim _typConnection As IConnectionVars

    '**************************************************************************************

    <cls_Sync.Field(Sync:=False)>
    Public _Orig_TypeID As Long

    <cls_Sync.Field(Sync:=False)>
    Public _Orig_ID As Long

    <cls_Sync.Field(Sync:=False)>
    Public _AffirmedSaveAsNew As Boolean = False


#End Region


#Region " Constants"

    ''' <summary>
    ''' Placeholder in ExportFileName that ExportFileNameWithReplacements replaces with the current
    ''' date.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Const _ExportFilenameVariableDate As String = "<<DATE>>"


    ''' <summary>
    ''' Placeholder in ExportFileName that ExportFileNameWithReplacements replaces with the current
    ''' time.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Const _ExportFilenameVariableTime As String = "<<TIME>>"

#End Region

#Region " Published functions"

    Public Function GetMainCriteria() As cls_MELNEREX_Report_Criteria
        Dim c As cls_MELNEREX_Report_Criteria
        Try

            ' Returns the first criterion flagged as main, so if several are flagged, list order
            ' decides; Nothing when none is flagged or the loop fails after the handler runs.
            For Each c In ReportCriteria
                If c.IsMainCriteria = YesNoType.Yes Then
                    Return c
                End If
            Next

            Return Nothing
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region


    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property IsDirty_Schedule As Boolean
        Get


            Dim valueList As List(Of String) = New List(Of String)
            ' The connection member is excluded so that only schedule values take part in the
            ' comparison.
            Dim PropertyExceptionList() As String = {"_typConnection"}

            Dim result As Boolean = clsCommonFunctions.EqualClassValues(_typConnection, Me._TaskSchedule, Me._Orig_TaskSchedule, valueList, PropertyExceptionList)


            ' Dirty means the current schedule differs from the original copy in some compared
            ' value.
            If result = False Then
                Return True
            Else
                Return False
            End If

        End Get
    End Property

    <cls_Sync.Field(Sync:=True)>
    Public Property ExportFilePath As String
        Get
            ' Normalises to exactly one trailing backslash, e.g. "C:\out\\" becomes "C:\out\";
            ' both Nothing and empty give "" so callers can prefix it to a file name.
            If _ExportFilePath <> "" Then
                Return _ExportFilePath.TrimEnd("\"c) & "\"
            Else
                Return ""
            End If


        End Get
        Set(Value As String)
            _ExportFilePath = Value
        End Set

    End Property

    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property ExportFileNameWithReplacements As String
        Get
            ' <<DATE>> becomes eight digits (yyyyMMdd) and <<TIME>> six digits (HHmmss); Now is
            ' read separately for each, and a Nothing file name yields "".
            Return If(Me.ExportFileName, "").Replace(cls_MELNEREX_Report._ExportFilenameVariableDate, Format(Now, "yyyyMMdd")).Replace(cls_MELNEREX_Report._ExportFilenameVariableTime, Format(Now, "HHmmss"))
        End Get

    End Property

#Region " Constructors"

    Public Sub New(typConnection As IConnectionVars)
        Try
            ' Must be assigned first, because LoadCriteriaSearchType reads the parameter table
            ' through this connection.
            Me._typConnection = typConnection

            Me.LoadCriteriaSearchType()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Leaves _typConnection and _CriteriaSearchType unset; the connection has to be supplied
    ''' before SQL generation, record counting or any error reporting.
    ''' </summary>
    Sub New()

    End Sub

#End Region


#Region " Private functions"

#Region " Search Fields"
    Private Function LoadCriteriaSearchType()
        Try
            _CriteriaSearchType = New List(Of cls_MELNEREX_Report_Criteria.CriteriaSearchType)
            Dim dstData As DataSet = clsParamVar.GetDataset(_typConnection, "MELNEREX_CRITERIA_SEARCH_TYPE", True, True, False)


            Dim dvData As DataView = dstData.Tables(0).DefaultView
            ' Sorting by Numfield2 fixes the order of the search types, while Numfield1 below
            ' carries each type's enum value.
            dvData.Sort = "Numfield2"
            For Each drv As DataRowView In dvData

                Dim cst As New cls_MELNEREX_Report_Criteria.CriteriaSearchType
                cst.Code = drv("Code").ToString
                cst.Description = drv("Description").ToString


                cst.TextTooltip = drv("Textfield1").ToString
                cst.NumberTooltip = drv("Textfield2").ToString
                cst.DateTooltip = drv("Textfield3").ToString

                ' Each Flagfield marks whether the search type is offered for text, number or date
                ' criteria.
                cst.AppliesToText = (drv("Flagfield1") = YesNoType.Yes)
                cst.AppliesToNumber = (drv("Flagfield2") = YesNoType.Yes)
                cst.AppliesToDate = (drv("Flagfield3") = YesNoType.Yes)

                cst.SearchTypeEnum = CInt(drv("Numfield1"))
                _CriteriaSearchType.Add(cst)
            Next
            ' The DataSet is disposed only on success; if a row fails to convert, the handler runs
            ' and the list keeps the rows added so far.
            dstData.Dispose()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region


#Region " SQL Generation"

#Region " Primary statements "

    'Gets field list
    Public Function GenerateSelect(bIncludeNaturalDisplayOrder As Boolean, Optional lTopRows As Long = 0, Optional bIncludeWhere As Boolean = False, Optional bSelectTotals As Boolean = False) As String

        Dim sSelect As String = String.Empty

        Try
            ' Delegates entirely to the builder; CInt throws for a top-row count beyond Integer
            ' range, which ends in the handler and an empty string.
            sSelect = Me._MELNEREXBuilder.SQLString(bIncludeWhere, False, CInt(lTopRows), bIncludeNaturalDisplayOrder, False, bSelectTotals)
            Return sSelect
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSelect
    End Function

    'Gets sort by statement
    Public Function GenerateOrderBy() As String

        Dim sOrderBy As String = String.Empty

        Try
            sOrderBy = Me._MELNEREXBuilder.GenerateSQLSortBy()

            Return sOrderBy
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOrderBy
    End Function

    'Gets where statement
    Public Function GenerateWhere() As String

        Dim sWhere As String = String.Empty

        Try
            Dim sOperator As String = ""
            ' Any other operator value joins criteria with no separator at all.
            Select Case Me.OperatorType
                Case e_OperatorType.OperatorAND
                    sOperator = " AND "
                Case e_OperatorType.OperatorOR
                    sOperator = " OR "
                Case Else
                    sOperator = ""
            End Select

            Dim sTemp As String
            For Each cri As cls_MELNEREX_Report_Criteria In Me.ReportCriteria

                ' Criteria with an empty FilterString are skipped, so they add no dangling
                ' operator.
                sTemp = cri.FilterString
                If sTemp <> "" Then
                    sWhere &= sOperator & sTemp
                End If
            Next

            If sWhere.Trim() <> "" Then

                'There were criteria, but there may have already been a "where" statement
                'If there was, add next to it and trim off the leading "and"

                If Me._MELNEREXBuilder.GenerateSQLWhere() = "" Then
                    ' With AND and two criteria the loop builds " AND a AND b"; after Trim and the
                    ' two character trims this becomes " WHERE  a AND b".
                    sWhere = " WHERE " & sWhere.Trim().TrimStart("AND".ToArray).TrimStart("OR".ToArray)
                Else
                    ' When the builder already has a WHERE, the leading operator is kept so that "
                    ' AND a" continues the builder's clause on the next line.
                    sWhere = Me._MELNEREXBuilder.GenerateSQLWhere & vbCrLf & sWhere
                End If
            Else
                ' With no report criteria the builder's own WHERE, possibly "", is used unchanged.
                sWhere = Me._MELNEREXBuilder.GenerateSQLWhere
            End If
            Return sWhere
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sWhere
    End Function
#End Region

#Region " Support Functions "

    'This functions adds the where statement to the select subcomponent
    Public Function AddWhereToSelect(sSelect As String, sWhere As String) As String
        Dim sSQL As String = ""
        Try

            Dim sTempLeft As String = ""
            Dim lTempLeft As Integer = -1
            If sSelect.EndsWith(vbCrLf) Then
                ' Drops one trailing CRLF (two characters) so the ") AS dt" suffix test below can
                ' match.
                sSelect = sSelect.Substring(0, sSelect.Length - 2)
            End If
            sSQL = sSelect
            If sSQL.EndsWith(") AS dt") Then '7 charachters
                sTempLeft = ") AS dt"
                lTempLeft = sSQL.LastIndexOf(sTempLeft)
                If lTempLeft > 0 Then
                    ' Strips the derived-table closing so the WHERE is inserted inside the derived
                    ' table and the suffix is appended again after it.
                    sSQL = sSQL.Substring(0, sSQL.Length - sTempLeft.Length)
                End If
            End If
            sSQL &= vbCrLf & sWhere
            ' Both conditions hold only when the ") AS dt" suffix was found and removed.
            If lTempLeft > 0 And sTempLeft > "" Then
                sSQL &= vbCrLf & sTempLeft
                'Remove the extra space from the Where when tables are inner not outer or crossed
                If VerifySQL(sSQL) = False Then
                    ' If the inner placement does not compile, it falls back to the WHERE after
                    ' the whole original select.
                    sSQL = sSelect & vbCrLf & sWhere
                End If
            End If

            Return sSQL
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Function VerifySQL(sSQL As String)
        Try
            Dim dt As New DataTable
            Dim sSelect As String = sSQL.Replace("%LANTAVIA_REPLACE%", "")
            ' NOEXEC ON makes SQL Server compile the batch without running it, so only syntax or
            ' binding errors surface as a SqlException.
            sSelect = "SET NOEXEC ON" & vbCrLf & sSelect & vbCrLf & "SET NOEXEC OFF"
            ' The trailing SELECT 1 runs after NOEXEC is switched off, giving Fill a result set
            ' when the batch compiles.
            sSelect += vbCrLf + "SELECT 1"

            Try
                Using sqlConnection As SqlConnection = New SqlConnection("Server=" & CType(_typConnection.dbcConnector, SQLServer).IPAddress & "," & CType(_typConnection.dbcConnector, SQLServer).PortNo & ";Database=" & CType(_typConnection.dbcConnector, SQLServer).DatabaseName & ";User Id=" & CType(_typConnection.dbcConnector, SQLServer).UserName & ";Password=" & CType(_typConnection.dbcConnector, SQLServer).Password)
                    sqlConnection.Open()
                    Using sda = New SqlDataAdapter(sSelect, sqlConnection)
                        'Do not care about other than SQL ERRORS
                        sda.Fill(dt)
                    End Using
                    sqlConnection.Close()
                End Using
                clsCommonFunctions.DebugWriteline("Verify SQL - No errors found!")
                Return True


            Catch sql_ex As SqlException
                clsCommonFunctions.DebugWriteline("Verify SQL falied " & sql_ex.Message.ToString)
                ' A SqlException means the statement does not compile; any other exception goes to
                ' the outer handler and also yields False.
                Return False
            End Try

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region " Full Statement "

    'Gets full statement
    Public Function GetSQLStatement(Optional iTopRows As Integer = 0, Optional iPageNumber As Integer = 0, Optional bSelectTotals As Boolean = False, Optional sOverrideWhere As String = "") As String
        Dim sSQL As String = String.Empty
        Try


            Dim sWhere As String = ""

            'Do not convert it into proper text replacement in the _MELNEREXBuilder.Item(...) as it breaks the Relationship when LOGIC = OUTER
            sSQL = Me.GenerateSelect(False, 0, False, bSelectTotals)
            sSQL &= vbCrLf
            ' A non-empty sOverrideWhere replaces the report's own criteria and the builder's
            ' WHERE entirely.
            If sOverrideWhere = "" Then
                sWhere = Me.GenerateWhere()
            Else
                sWhere = sOverrideWhere
            End If
            sSQL = AddWhereToSelect(sSQL, sWhere)

            sSQL &= vbCrLf

            If bSelectTotals = True Then
                ' Totals queries return before sorting and paging are applied.
                Return sSQL
            End If

            'Currently we cannot find a way to compare the SELECT TOP number and the GROUP BY record counts. Therefore, we do not use the GROUP BY
            If iTopRows > 0 Then
                ' Paging inserts the sort clause itself, inside ROW_NUMBER or after TOP, so ORDER
                ' BY is not appended here.
                SetSQLToPage(sSQL, iTopRows, iPageNumber)
            Else
                sSQL &= Me.GenerateOrderBy()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    Public Function GetRecordCount() As Long

        Dim sSQL As String = ""

        Try

            Dim dstTemp As DataSet
            Dim sbTemp As New StringBuilder


            'Extract SELECT values, information after select
            sSQL = Me.GenerateSelect(False, 0, False, False)

            ' The WHERE is appended directly with no CRLF, unlike GetSQLStatement, and without
            ' AddWhereToSelect.
            sSQL &= Me.GenerateWhere()
            If sSQL.Trim = "" Then
                Return 0
            End If

            Dim iPosStar As Integer = InStr(sSQL, "*")

            If iPosStar > 1 Then
                ' InStr is 1-based, so for "SELECT * FROM t" it returns 8 and Substring(6) keeps "
                ' * FROM t", starting at the space before the star.
                sSQL = sSQL.Substring(iPosStar - 2)
            Else
                'find after the word select
                sSQL = sSQL.Substring(InStr(sSQL.ToUpper, "SELECT") + 5)

            End If

            ' The result is "SELECT COUNT(*) AS NumRecords FROM (SELECT * FROM t ...) AS Records",
            ' counting rows of the whole query.
            sbTemp.Append("SELECT COUNT(*) AS NumRecords FROM (SELECT")
            sbTemp.Append(sSQL)
            sbTemp.Append(") AS Records")
            sSQL = sbTemp.ToString

            ' A cloned connector runs the count, so the shared connection is not opened or
            ' changed.
            Dim objConnClone As IDatabaseInterface = Me._typConnection.dbcConnector.Clone
            objConnClone.OpenConnection()

            dstTemp = objConnClone.GetDataSet(sSQL)
            objConnClone.Dispose()

            If objConnClone.DatasetIsEmpty(dstTemp) = TrueFalseErrorType.False Then
                ' Returns the single count value; an empty result, an empty statement or a failure
                ' gives 0.
                Return dstTemp.Tables(0).Rows(0).Item(0)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return 0
        End Try

        Return 0


    End Function


    ''' <summary>
    ''' ByRef: the caller's statement is replaced by the paged form; it is left unchanged when empty
    ''' or when iTopRows is not positive.
    ''' </summary>
    Private Sub SetSQLToPage(ByRef sSQL As String, iTopRows As Integer, iPageNumber As Integer)
        Try
            If sSQL.Trim() = "" Then Return

            Dim sSelectFields As String = ""

            Dim iPosStar As Integer = InStr(sSQL, "*")

            If iPosStar > 1 Then
                ' Uses the same star-or-SELECT extraction as GetRecordCount, so sSelectFields
                ' keeps everything after the SELECT keyword.
                sSelectFields = sSQL.Substring(iPosStar - 2)
            Else
                'find after the word select
                sSelectFields = sSQL.Substring(InStr(sSQL.ToUpper, "SELECT") + 5)

            End If

            If iTopRows > 0 Then
                Dim sbTopSQL As New StringBuilder
                If iPageNumber > 1 Then
                    sbTopSQL.Append("SELECT * FROM (SELECT ROW_NUMBER() OVER ( ")
                    If GenerateOrderBy() = "" Then
                        ' ROW_NUMBER needs an ORDER BY, so when the builder has no sort clause,
                        ' @@rowcount supplies one.
                        sbTopSQL.Append("ORDER BY @@rowcount")

                    Else
                        sbTopSQL.Append(GenerateOrderBy())
                    End If

                    sbTopSQL.Append(") AS _lantaviaOrderByForPaging, ")
                    sbTopSQL.Append(sSelectFields)
                    ' For 50 rows per page, page 3 gives BETWEEN 101 AND 150. The outer SELECT
                    ' * also returns the _lantaviaOrderByForPaging column.
                    sbTopSQL.Append(") AS DBGridLines WHERE _lantaviaOrderByForPaging BETWEEN " & ((iPageNumber - 1) * iTopRows) + 1)
                    sbTopSQL.Append(" AND " & iPageNumber * iTopRows)
                    sbTopSQL.Append(" ORDER BY _lantaviaOrderByForPaging")

                Else
                    ' Page 0 or 1 uses TOP n followed by the sort clause, e.g. "SELECT TOP 50 ...
                    ' ORDER BY ...".
                    sbTopSQL.Append("SELECT TOP " & iTopRows & " ")
                    sbTopSQL.Append(sSelectFields & GenerateOrderBy())

                End If

                sSQL = sbTopSQL.ToString
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region


#End Region

#End Region

End Class
