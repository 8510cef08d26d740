' Holds a form definition that binds a report layout to one data source and builds the SQL pieces
' for that source. _eDataSourceType selects the source. Builder and report queries delegate to the
' loaded _MELNEREXBuilder or _MELNEREXReport objects, while tables and procedures are reached by
' name through DataSourceName. Each Generate method switches on that same type and reports errors
' to the connection's handler instead of throwing, returning an empty string in that case.
' IsDirty_Schedule compares the task schedule with its original copy, and Dispose releases the
' report's SQL data source and, when asked, the report itself.
Imports System.IO
Imports System.Xml.Serialization

Imports DevExpress.XtraReports.UI

Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA

<Serializable, cls_Sync.Table("MELNEREX_Form", IsSync:=True, SyncType:="lantaviaSync.clsSync")>
Public Class cls_MELNEREX_Form
    Inherits cls_Sync

    <cls_Sync.Field(Sync:=False)> Public ID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Builder", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Builder")> Public MELNEREXBuilderID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Report", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Report")> Public MELNEREXReportID As Long
    <cls_Sync.Field(Sync:=True)> Public Name As String = ""
    <cls_Sync.Field(Sync:=True)> Public Description As String = ""
    <cls_Sync.Field(Sync:=True)> Public Code As String = ""
    ''' <summary>
    ''' The layout is held as a String here, while its database column is declared VARBINARY(MAX)
    ''' through DBFieldDataType.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DBFieldDataType:="VARBINARY(MAX)")> Public ReportLayout As String = ""
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_TYPE")> Public TypeID As Long
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.MELNEREX_INPUT_DATASOURCE_TYPE")> Public DataSourceTypeID As Long
    <cls_Sync.Field(Sync:=True)> Public DataSourceName As String = ""
    <cls_Sync.Field(Sync:=True)> Public IsModified As YesNoType = 0
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UpdatedByID As Long
    <cls_Sync.Field(Sync:=True)> Public DateCreated As Date
    <cls_Sync.Field(Sync:=True)> Public DateUpdated As Date
    <cls_Sync.Field(Sync:=True)> Public Active As YesNoType = 1
    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_REPORT_ITEM")> Public ReportItemID As Long
    <cls_Sync.Field(Sync:=True)> Public DesignFilterString As String
    <cls_Sync.Field(Sync:=True)> Public DesignPreviewRows As Integer
    ''' <summary>
    ''' Points at another row of the same form table, resolved by GUID lookup like the other
    ''' references.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Form", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Form")> Public NextFormID As Long
    <cls_Sync.Field(Sync:=True)> Public ModuleID As Long
    <cls_Sync.Field(Sync:=True)> Public AlwaysPrintNextForm As YesNoType = 0

    'data cols
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _MELNEREXReport As cls_MELNEREX_Report
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _MELNEREXBuilder As cls_MELNEREX_Builder
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _mstrReportLayout As MemoryStream
    ''' <summary>
    ''' A new XtraReport is created with every instance. Dispose with bFullDispose is the shown path
    ''' that disposes it and clears the field.
    ''' </summary>
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _XtraReport As New XtraReport

    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _TaskSchedule As cls_TaskSchedule
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _Orig_TaskSchedule As cls_TaskSchedule


    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _Orig_TypeID As Long
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _Orig_ID As Long
    <XmlIgnore, cls_Sync.Field(Sync:=False)> Public _AffirmedSaveAsNew As Boolean = False

    ''' <summary>
    ''' Unlike the data columns above it, this has no XmlIgnore, so XML serialization keeps it.
    ''' Every Generate method depends on it to choose a branch.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _eDataSourceType As enumMELNEREXInputDataSourceType = 0
    <cls_Sync.Field(Sync:=False)> Public _eReportItem As enumLANTAVIAFormsReportItem = 0

    ''' <summary>
    ''' Returns False only when EqualClassValues reports the current and original schedules equal.
    ''' Any reported difference marks the schedule dirty.
    ''' </summary>
    Public ReadOnly Property IsDirty_Schedule(typConnection As IConnectionVars) As Boolean
        Get
            Dim changesList As New List(Of String)
            ' Members named here are left out of the comparison, so changes to them alone never
            ' make the schedule dirty.
            Dim IgnoreList() As String = {"_typConnection", "ReferenceID"}
            If clsCommonFunctions.EqualClassValues(typConnection, Me._TaskSchedule, Me._Orig_TaskSchedule, changesList, IgnoreList) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builder and report sources need _MELNEREXBuilder or _MELNEREXReport loaded. On an unmatched type, or
    ''' an error reported to the handler, the result is an empty string.
    ''' </summary>
    Public Function GenerateQueryName(typConnection As IConnectionVars) As String
        Dim sQry As String = String.Empty
        Try
            Select Case Me._eDataSourceType
                Case enumMELNEREXInputDataSourceType.MELNEREX_BUILDER_QUERY
                    sQry = Me._MELNEREXBuilder.Name
                Case enumMELNEREXInputDataSourceType.MELNEREX_REPORT_QUERY
                    sQry = Me._MELNEREXReport.Name
                Case enumMELNEREXInputDataSourceType.PROCEDURE, enumMELNEREXInputDataSourceType.TABLE
                    sQry = Me.DataSourceName
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sQry
    End Function

    ''' <summary>
    ''' lTopRows of 0 or less means no row limit. bIncludeNaturalDisplayOrder adds a
    ''' NaturalDisplayOrder column on the table and procedure path and is passed through on the
    ''' builder and report paths.
    ''' </summary>
    Public Function GenerateSelect(typConnection As IConnectionVars, bIncludeNaturalDisplayOrder As Boolean, Optional sIDColumnName As String = "", Optional lTopRows As Long = 0, Optional bIncludeOrderBy As Boolean = False) As String
        Dim sSQL As String = String.Empty
        Try
            Select Case Me._eDataSourceType
                Case enumMELNEREXInputDataSourceType.MELNEREX_BUILDER_QUERY
                    ' lTopRows is narrowed with CInt here. A value above Integer.MaxValue raises
                    ' an overflow, which the handler receives, and the result is an empty string.
                    sSQL = Me._MELNEREXBuilder.SQLString(False, bIncludeOrderBy, CInt(lTopRows), bIncludeNaturalDisplayOrder, False, False)

                Case enumMELNEREXInputDataSourceType.MELNEREX_REPORT_QUERY
                    sSQL = Me._MELNEREXReport.GenerateSelect(bIncludeNaturalDisplayOrder, lTopRows, False, False)

                Case enumMELNEREXInputDataSourceType.TABLE, enumMELNEREXInputDataSourceType.PROCEDURE
                    ' With lTopRows 10, natural order on, no ID column name and DataSourceName
                    ' Orders, this builds SELECT TOP 10 *, ID AS NaturalDisplayOrder FROM
                    ' [_ivOrders], spread across lines.
                    sSQL = " SELECT " & vbNewLine
                    If lTopRows > 0 Then sSQL &= " TOP " & lTopRows.ToString
                    sSQL &= " * " & vbNewLine
                    If bIncludeNaturalDisplayOrder Then
                        sSQL &= " , "
                        ' The ID column name is inserted as given, without brackets, and falls
                        ' back to ID when empty.
                        If sIDColumnName <> "" Then
                            sSQL &= " " & sIDColumnName & " "
                        Else
                            sSQL &= " ID "
                        End If
                        sSQL &= " AS NaturalDisplayOrder" & vbNewLine
                    End If

                    ' The source is read through an object whose name is DataSourceName prefixed
                    ' with _iv, bracketed with "]" doubled.
                    sSQL &= " FROM [_iv" & Replace(Me.DataSourceName, "]", "]]") & "] " & vbNewLine

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Tables and procedures have no filter, and any type not listed also returns an empty string.
    ''' </summary>
    Public Function GenerateWhere(typConnection As IConnectionVars) As String

        Dim sWhere As String = String.Empty
        Try
            Select Case Me._eDataSourceType
                Case enumMELNEREXInputDataSourceType.MELNEREX_BUILDER_QUERY
                    sWhere = Me._MELNEREXBuilder.GenerateSQLWhere
                Case enumMELNEREXInputDataSourceType.MELNEREX_REPORT_QUERY
                    sWhere = Me._MELNEREXReport.GenerateWhere
                Case enumMELNEREXInputDataSourceType.TABLE, enumMELNEREXInputDataSourceType.PROCEDURE
                    sWhere = ""
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sWhere
    End Function

    ''' <summary>
    ''' Mirrors GenerateWhere, but the sort for a report query comes from the report's builder
    ''' rather than from the report itself.
    ''' </summary>
    Public Function GenerateOrderBy(typConnection As IConnectionVars) As String
        Dim sSQLOrderBy As String = String.Empty
        Try
            Select Case Me._eDataSourceType
                Case enumMELNEREXInputDataSourceType.MELNEREX_BUILDER_QUERY
                    sSQLOrderBy = Me._MELNEREXBuilder.GenerateSQLSortBy
                Case enumMELNEREXInputDataSourceType.MELNEREX_REPORT_QUERY
                    ' Report sort order comes from the report's own builder, so
                    ' _MELNEREXReport._MELNEREXBuilder must be loaded.
                    sSQLOrderBy = Me._MELNEREXReport._MELNEREXBuilder.GenerateSQLSortBy
                Case enumMELNEREXInputDataSourceType.TABLE, enumMELNEREXInputDataSourceType.PROCEDURE
                    sSQLOrderBy = ""
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLOrderBy
    End Function

    ''' <summary>
    ''' With bFullDispose False, only the report's SQL data source and connection are released, and
    ''' _XtraReport stays usable. With True, the report is also disposed and cleared.
    ''' </summary>
    Public Sub Dispose(ByVal typConnection As IConnectionVars, ByVal bFullDispose As Boolean)

        Try
            If Me._XtraReport IsNot Nothing Then 'report builder
                If TypeOf (_XtraReport.DataSource) Is DevExpress.DataAccess.Sql.SqlDataSource Then
                    Dim SSource As DevExpress.DataAccess.Sql.SqlDataSource = CType(_XtraReport.DataSource, DevExpress.DataAccess.Sql.SqlDataSource)
                    If SSource IsNot Nothing Then
                        ' The connection is closed before the data source is disposed, so the
                        ' source is not torn down while its connection is still open.
                        Call SSource.Connection.Close()
                        Call SSource.Dispose()
                        SSource = Nothing
                    End If
                End If
                If bFullDispose Then
                    Call Me._XtraReport.Dispose()
                    Me._XtraReport = Nothing
                End If
            End If
            ' The layout stream is disposed whatever bFullDispose is, but the field keeps its
            ' reference.
            If Me._mstrReportLayout IsNot Nothing Then
                Call Me._mstrReportLayout.Dispose()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
