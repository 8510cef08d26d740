' Holds the saved layout of one report column (its name, positions, type, formats, grouping,
' summaries, width and sort order) and links to its report through MELNEREXReportID.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

<cls_Sync.Table("MELNEREX_Report_Column", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
<Serializable()>
Public Class cls_MELNEREX_Report_Column
    Inherits cls_Sync

#Region " Internal Members"

    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Report", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Report")>
    Public MELNEREXReportID As Long

    <cls_Sync.Field(Sync:=True)>
    Public ColumnName As String = ""

    ''' <summary>
    ''' AbsoluteIndex and VisibleIndex are stored separately, so a column keeps its absolute
    ''' position while its visible position changes.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public AbsoluteIndex As Integer

    <cls_Sync.Field(Sync:=True)>
    Public VisibleIndex As Integer

    <cls_Sync.Field(Sync:=True)>
    Public ColumnTypeName As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public FormatString As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public GroupIndex As Integer

    ''' <summary>
    ''' Unlike the other settings, the grouping interval is not synced.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> 'Default pattern for data grouping 
    Public GroupInterval As String

    <cls_Sync.Field(Sync:=True)>
    Public HeaderDisplayFormat As String = ""

    ''' <summary>
    ''' Header, footer and column summary types all default to 6.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public HeaderSummaryType As Integer = 6

    <cls_Sync.Field(Sync:=True)>
    Public HeaderFormat As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public FooterName As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public FooterSummaryType As Integer = 6

    <cls_Sync.Field(Sync:=True)>
    Public FooterFormat As String = ""

    <cls_Sync.Field(Sync:=True)>
    Public Active As YesNoType = YesNoType.Yes

    <cls_Sync.Field(Sync:=True)>
    Public ColumnWidth As Integer

    <cls_Sync.Field(Sync:=True)>
    Public ColumnSummaryType As Integer = 6

    <cls_Sync.Field(Sync:=True)>
    Public ColumnSummaryFormat As String = ""

    ''' <summary>
    ''' Stored and synced with the other column settings; the shown code does not read it.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Sortorder As Integer

#End Region

End Class
