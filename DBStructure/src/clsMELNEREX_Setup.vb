' Holds three data classes and no methods: a view record (name, SQL text, notes, audit fields), a
' synchronised report-format record, and a reprint audit record. The report-format class inherits
' cls_Sync and describes itself through attributes. The class-level Table attribute names the
' table and sync type. Per-field Field attributes choose which columns sync and which foreign keys
' are matched through a GUID lookup table and dependant class.
Imports DevExpress.XtraEditors.Controls
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.InterfacesWin
Imports Newtonsoft.Json

Public Class cls_MELNEREX_View
    ''' <summary>
    ''' Shared, so every view instance reads the same prefix, and changing it affects all of them.
    ''' </summary>
    Public Shared Prefix As String = "_iv"
    ''' <summary>
    ''' The string fields start as "" rather than Nothing, so a new instance can be concatenated or
    ''' compared without null checks.
    ''' </summary>
    Public Name As String = ""
    Public Description As String = ""
    Public SQL_Statement As String = ""
    Public Notes As String = ""

    Public ID As Long
    Public EnteredByID As Long
    Public LastUserID As Long 'LastUserID
    Public LastUpdated As DateTime  'LastUpdated
    Public DateEntered As DateTime  'DateEntered
End Class

''' <summary>
''' IsSync and SyncType on the class attribute mark the whole record for synchronisation; individual
''' fields still opt in or out with their own Field attribute.
''' </summary>
<LANTAVIA.Entities.cls_Sync.Table("FormsReportFormat", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_FormsReportFormat
    Inherits cls_Sync
#Region "Properties"
    ''' <summary>
    ''' ID, FormOverrideID and _IsModified are excluded from sync and stay local to each database,
    ''' while every other field is marked to sync.
    ''' </summary>
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=False)> Public ID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_SYSTEM_MODULE")> Public SystemModuleID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_REPORT_ITEM")> Public ReportItemID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_REPORT_FORMAT")> Public UseReportFormatID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, DependantClass:="cls_MELNEREX_Form", GUIDLookup:=True, GUIDLookupTable:="MELNEREX_Form")> Public MELNEREXFormID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.LANTAVIA_FORMS_REPORT_DESTINATION")> Public DefaultOutputTypeID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=False)> Public FormOverrideID As Long       'this is used to take precedence when the user overrides the actual form name
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public CreatedByID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True, DependantClass:="cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UpdatedByID As Long
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True)> Public DateCreated As DateTime
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True)> Public DateUpdated As DateTime
    ''' <summary>
    ''' Defaults to Yes, so a newly created format is active unless the caller changes it.
    ''' </summary>
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    <LANTAVIA.Entities.cls_Sync.Field(Sync:=False)> Public _IsModified As Boolean = False
#End Region

End Class
''' <summary>
''' Plain reprint audit record; ManualReason starts as "" while _DocumentNo has no initialiser and
''' is Nothing until assigned.
''' </summary>
Public Class cls_RePrintAuditLog
    Public ID As Long
    Public ReportItem As Integer
    Public ReferenceID As Long
    Public ReprintReasonID As Long
    Public ManualReason As String = ""
    Public UserID As Long
    Public AuthorisationUserID As Long
    Public PrintWhen As Date
    Public PrintCount As Integer
    Public _DocumentNo As String
End Class
