' Describes how one entity class or parameter group is synchronised, and carries that
' configuration's run-time state through a sync run. FullClassName drives most derived values:
' AssemblyName, ClassName, SyncConfigType, SyncClassType and TableName are worked out from it on
' every read, and a "Param." prefix switches them to the parameter handling. The attribute, field
' and dependency data are set from outside, and progress is then recorded through the last-sync
' timestamps, IDs and GUIDs, SyncResults and SyncStatus. The SyncStatus setter raises
' StatusChanged before its property-change notification. Validation problems enter through
' AddError, and SyncConfigStatus reports Valid only while that error list is empty.
Imports System.ComponentModel
Imports LANTAVIA
Imports LANTAVIA.Entities

''' <summary>
''' The class carries its own table attribute, so a sync configuration can itself be described as
''' the "SyncConfig" table. Properties marked Sync:=True are flagged for synchronisation, and those
''' marked Sync:=False are not.
''' </summary>
<Cls_Sync.Table("SyncConfig", IsSync:=True, SyncType:="lantaviaSync.clsSync")>
Public Class cls_SyncConfig
    Inherits Cls_Sync

    ''' <summary>
    ''' Raised by the SyncStatus setter on every assignment, even when the value is unchanged.
    ''' StatusChangedEventHasListener reports whether any handler is attached.
    ''' </summary>
    Public Event StatusChanged(ByVal sender As Object, ByVal e As SyncConfigStatusEventArgs)


    Public Class SyncConfigStatusEventArgs
        Inherits EventArgs
        Public Property Status As Enums.SyncConfigStatus
    End Class

    ''' <summary>
    ''' Does nothing itself; every starting value comes from the field initialisers further down,
    ''' including the non-null lists.
    ''' </summary>
    Public Sub New()

    End Sub

#Region "Properties"

    <Cls_Sync.Field(Sync:=False)>
    Public Property ID() As Long
        Get
            Return _ID
        End Get
        Set(ByVal value As Long)
            _ID = value
            PropertyChangedEventHandler("ID")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property FullClassName() As String
        Get
            Return _FullClassName
        End Get
        Set(ByVal value As String)
            _FullClassName = value
            PropertyChangedEventHandler("FullClassName")
        End Set
    End Property


    ''' <summary>
    ''' "Param.SYNC_DIRECTION" gives "DBStructure", not "Param", because parameter configurations
    ''' are served from this assembly. "Sales.cls_Order" gives "Sales", and a name without a dot is
    ''' returned whole.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property AssemblyName() As String
        Get
            ' The prefix test is case-insensitive, so "param.X" also counts as a parameter
            ' configuration. SyncConfigType and SyncClassType use the same test.
            If FullClassName.ToUpper.StartsWith("PARAM.".ToUpper) = True Then
                Return "DBStructure"
            End If
            If Not _FullClassName.Contains(".") Then Return _FullClassName
            Return _FullClassName.Split(".")(0)
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncTypeAssemblyName() As String
        Get
            ' SyncConfigClassAttributes must be assigned before this is read. With the SyncType
            ' from the class attribute, "lantaviaSync.clsSync" gives "lantaviaSync"; a SyncType
            ' without a dot gives an empty string.
            If Not _SyncConfigClassAttributes.SyncType.Contains(".") Then Return ""
            Return _SyncConfigClassAttributes.SyncType.Split(".")(0)
        End Get
    End Property


    ''' <summary>
    ''' Takes the second dot-separated segment only. "Sales.cls_Order" gives "cls_Order", and
    ''' "A.B.C" gives "B". A name without a dot is returned unchanged, which is the same value
    ''' AssemblyName gives in that case.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True)>
    Public ReadOnly Property ClassName() As String
        Get
            If Not _FullClassName.Contains(".") Then Return _FullClassName
            Return _FullClassName.Split(".")(1)
        End Get

    End Property

    <Cls_Sync.Field(Sync:=True)>
    Public Property ChunkSizeGET() As Integer
        Get
            Return _ChunkSizeGET
        End Get
        Set(ByVal value As Integer)
            _ChunkSizeGET = value
            PropertyChangedEventHandler("ChunkSizeGET")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=True)>
    Public Property ChunkSizePOST() As Integer
        Get
            Return _ChunkSizePOST
        End Get
        Set(ByVal value As Integer)
            _ChunkSizePOST = value
            PropertyChangedEventHandler("ChunkSizePOST")
        End Set
    End Property


    ''' <summary>
    ''' Has three outcomes that callers can tell apart. Parameter configurations give "Param". Class
    ''' names starting with "cls_" in any case give the attribute's Name, or an empty string while
    ''' SyncConfigClassAttributes is still unset. Every other class name gives Nothing.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property TableName() As String
        Get
            If SyncConfigType = Enums.SyncConfigType.Param Then Return "Param"
            If ClassName.ToUpper.StartsWith("cls_".ToUpper) Then
                Dim result = String.Empty
                If SyncConfigClassAttributes IsNot Nothing Then result = SyncConfigClassAttributes.Name
                Return result
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The dependant class is written in the same "Param." form that SyncConfigType recognises, so
    ''' the sync direction is itself a parameter configuration looked up by GUID in the PARAM table.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SYNC_DIRECTION", IgnoreValidation:=True)>
    Public Property SyncDirectionParamID() As Integer
        Get
            Return _SyncDirectionParamID
        End Get
        Set(ByVal value As Integer)
            _SyncDirectionParamID = value
            PropertyChangedEventHandler("SyncDirectionParamID")
        End Set
    End Property


    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncDirectionText() As String
        Get
            Return _SyncDirectionText
        End Get
        Set(ByVal value As String)
            _SyncDirectionText = value
            PropertyChangedEventHandler("SyncDirectionText")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property Source() As String
        Get
            Return _Source
        End Get
        Set(ByVal value As String)
            _Source = value
            PropertyChangedEventHandler("Source")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property Destination() As String
        Get
            Return _Destination
        End Get
        Set(ByVal value As String)
            _Destination = value
            PropertyChangedEventHandler("Destination")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property BothWayFlag() As Boolean
        Get
            Return _BothWayFlag
        End Get
        Set(ByVal value As Boolean)
            _BothWayFlag = value
            PropertyChangedEventHandler("BothWayFlag")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncRequestDateTime() As DateTimeOffset
        Get
            Return _SyncRequestDateTime
        End Get
        Set(ByVal value As DateTimeOffset)
            _SyncRequestDateTime = value
            PropertyChangedEventHandler("SyncRequestDateTime")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=True)>
    Public Property LastUpdated() As DateTimeOffset
        Get
            Return _LastUpdated
        End Get
        Set(ByVal value As DateTimeOffset)
            _LastUpdated = value
            PropertyChangedEventHandler("LastUpdated")
        End Set
    End Property


    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigObject() As Object
        Get
            Return _SyncConfigObject
        End Get
        Set(ByVal value As Object)
            _SyncConfigObject = value
            PropertyChangedEventHandler("SyncConfigObject")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigClassMethod() As ISyncConfigMethod
        Get
            Return _SyncConfigClassMethod
        End Get
        Set(value As ISyncConfigMethod)
            _SyncConfigClassMethod = value
            PropertyChangedEventHandler("SyncConfigClassMethod")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigObjectType() As Type
        Get
            Return _SyncConfigObjectType
        End Get
        Set(ByVal value As Type)
            _SyncConfigObjectType = value
            PropertyChangedEventHandler("SyncConfigObjectType")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigClassAttributes() As Cls_Sync.Table
        Get
            Return _SyncConfigClassAttributes
        End Get
        Set(ByVal value As Cls_Sync.Table)
            _SyncConfigClassAttributes = value
            PropertyChangedEventHandler("SyncConfigClassAttributes")
        End Set
    End Property


    ''' <summary>
    ''' Computed afresh on every read from the error count, so adding an error through AddError
    ''' flips it to Invalid at once. No code in this class removes errors, so it never returns to
    ''' Valid on the same instance.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncConfigStatus() As Enums.SyncConfigStatus
        Get
            If SyncConfigErrorCount = 0 Then
                Return Enums.SyncConfigStatus.Valid
            Else
                Return Enums.SyncConfigStatus.Invalid
            End If
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigProcesses() As List(Of cls_SyncConfigProcess)
        Get
            Return _SyncConfigProcesses
        End Get
        Set(ByVal value As List(Of cls_SyncConfigProcess))
            _SyncConfigProcesses = value
            PropertyChangedEventHandler("SyncConfigProcess")
        End Set
    End Property


    ''' <summary>
    ''' Assigning this notifies in two steps: first the StatusChanged event with the new value
    ''' wrapped in SyncConfigStatusEventArgs, then the general property-change handler. Listeners on
    ''' StatusChanged therefore run before property bindings refresh.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True)>
    Public Property SyncStatus() As Enums.SyncStatus
        Get
            Return _SyncStatus
        End Get
        Set(ByVal value As Enums.SyncStatus)
            _SyncStatus = value

            RaiseEvent StatusChanged(Me, New SyncConfigStatusEventArgs With {.Status = value})
            PropertyChangedEventHandler("SyncStatus")

        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncResults() As List(Of Cls_Sync.SyncResult)
        Get
            Return _SyncResults
        End Get
        Set(ByVal value As List(Of Cls_Sync.SyncResult))
            _SyncResults = value
            PropertyChangedEventHandler("SyncResults")
        End Set
    End Property
    ''' <summary>
    ''' Joins every result message with a leading space, so messages "A" and "B" give " A B". An
    ''' empty SyncResults list gives an empty string. The list starts non-null, but assigning
    ''' Nothing through the setter would make this throw.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncMessage() As String
        Get
            Dim result As String = String.Empty
            If SyncResults.Count > 0 Then
                For Each msg As Cls_Sync.SyncResult In SyncResults
                    result = result & " " & msg.Message
                Next
            End If
            Return result
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigClassFields() As List(Of Cls_Sync.ClassField)
        Get
            Return _SyncConfigClassFields
        End Get
        Set(ByVal value As List(Of Cls_Sync.ClassField))
            _SyncConfigClassFields = value
            PropertyChangedEventHandler("SyncConfigClassFields")
        End Set
    End Property


    <Cls_Sync.Field(Sync:=False)>
    Public Property LastGetSyncDateTime() As DateTimeOffset
        Get
            Return _LastGetSyncDateTime
        End Get
        Set(ByVal value As DateTimeOffset)
            _LastGetSyncDateTime = value
            PropertyChangedEventHandler("LastGetSyncDateTime")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property LastPostSyncDateTime() As DateTimeOffset
        Get
            Return _LastPostSyncDateTime
        End Get
        Set(ByVal value As DateTimeOffset)
            _LastPostSyncDateTime = value
            PropertyChangedEventHandler("LastPostSyncDateTime")
        End Set
    End Property

    ''' <summary>
    ''' The getter reads .Value directly. That is only reached with a value because the backing
    ''' field starts at Guid.Empty and the setter only ever stores a non-null Guid. The same holds
    ''' for the other three last-sync GUID and ID properties below.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public Property LastGetSyncGUID() As Guid
        Get
            Return _LastGetSyncGUID.Value
        End Get
        Set(ByVal value As Guid)
            _LastGetSyncGUID = value
            PropertyChangedEventHandler("LastGetSyncGUID")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property LastPostSyncGUID() As Guid
        Get
            Return _LastPostSyncGUID.Value
        End Get
        Set(ByVal value As Guid)
            _LastPostSyncGUID = value
            PropertyChangedEventHandler("LastPostSyncGUID")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property LastPostSyncID() As Long
        Get
            Return _LastPostSyncID.Value
        End Get
        Set(ByVal value As Long)
            _LastPostSyncID = value
            PropertyChangedEventHandler("LastPostSyncID")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property LastGetSyncID() As Long
        Get
            Return _LastGetSyncID.Value
        End Get
        Set(ByVal value As Long)
            _LastGetSyncID = value
            PropertyChangedEventHandler("LastGetSyncID")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncConfigStatusDescription() As String
        Get
            Return GetEnumDescription(SyncConfigStatus)
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncStatusDescription() As String
        Get
            Return GetEnumDescription(SyncStatus)
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncConfigType() As Enums.SyncConfigType
        Get
            If FullClassName.ToUpper.StartsWith("PARAM.".ToUpper) Then
                Return Enums.SyncConfigType.Param
            Else
                Return Enums.SyncConfigType.Database
            End If
        End Get
    End Property

    ''' <summary>
    ''' Every parameter configuration shares the single handler type "DBStructure.cls_ParamSync".
    ''' Any other configuration names its own class, so "Sales.cls_Order" maps to itself.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncClassType() As String
        Get
            If FullClassName.ToUpper.StartsWith("PARAM.".ToUpper) Then
                Return "DBStructure.cls_ParamSync"
            Else
                Return FullClassName
            End If
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncConfigDependantClasses() As List(Of cls_SyncConfig)
        Get
            Return _SyncConfigDependantClasses
        End Get
        Set(ByVal value As List(Of cls_SyncConfig))
            _SyncConfigDependantClasses = value
            PropertyChangedEventHandler("DependantClasses")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property SyncColumns() As List(Of String)
        Get
            Return _SyncColumns
        End Get
        Set(ByVal value As List(Of String))
            _SyncColumns = value
            PropertyChangedEventHandler("SyncColumns")
        End Set
    End Property

    ''' <summary>
    ''' Read-only and never replaced, so the list object stays the same for the life of the
    ''' instance. Entries are added only through AddError.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncConfigErrors() As List(Of ClassFieldError)
        Get
            Return _SyncConfigErrors
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncConfigErrorCount() As Integer
        Get
            Return _SyncConfigErrors.Count
        End Get
    End Property

    <Cls_Sync.Field(Sync:=True)>
    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
            PropertyChangedEventHandler("Active")
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property RecordsUpdated() As Integer
        Get
            Return _RecordsUpdated
        End Get
        Set(ByVal value As Integer)
            _RecordsUpdated = value
            PropertyChangedEventHandler("RecordsUpdated")
        End Set
    End Property

    ''' <summary>
    ''' Unlike most setters here, this one and the warehouse and interval setters below raise no
    ''' property-change notification.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public Property ValidationCompleted() As Boolean
        Get
            Return _ValidationCompleted
        End Get
        Set(ByVal value As Boolean)
            _ValidationCompleted = value
        End Set
    End Property


    ''' <summary>
    ''' The warehouse is resolved by GUID lookup against WMS_Warehouse, and the attribute also gives
    ''' WarehouseId as a filter name.
    ''' </summary>
    <Cls_Sync.Field(Sync:=True, DependantClass:="cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId", IgnoreValidation:=True)>
    Public Property WarehouseId() As Long
        Get
            Return _WarehouseId
        End Get
        Set(ByVal value As Long)
            _WarehouseId = value
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property WarehouseCode() As String
        Get
            Return _WarehouseCode
        End Get
        Set(ByVal value As String)
            _WarehouseCode = value
        End Set
    End Property

    <Cls_Sync.Field(Sync:=True)>
    Public Property SyncInterval() As Decimal
        Get
            Return _SyncInterval
        End Get
        Set(ByVal value As Decimal)
            _SyncInterval = value
        End Set
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public Property UpdateDateTimeOffset() As DateTimeOffset
        Get
            Return _UpdateDateTimeOffset
        End Get
        Set(ByVal value As DateTimeOffset)
            _UpdateDateTimeOffset = value
            PropertyChangedEventHandler("UpdateDateTimeOffset")
        End Set
    End Property
    ''' <summary>
    ''' Typed as Object but stored as Boolean through CBool. Nothing becomes False and the string
    ''' "True" becomes True, while a non-boolean string such as "abc" throws InvalidCastException.
    ''' The getter always returns a boxed Boolean.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public Property IsLookupDependancy() As Object
        Get
            Return _IsLookupDependancy
        End Get
        Set(ByVal value As Object)
            _IsLookupDependancy = CBool(value)

        End Set
    End Property
    ''' <summary>
    ''' Measures from SyncRequestDateTime to the end of the sync. The end is the last GET time, or
    ''' the last POST time when no GET time has been recorded.
    ''' </summary>
    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property SyncDuration As String
        Get
            Dim retStr As String
            Dim rtsSpan As TimeSpan
            Dim dtoSyncEnd As DateTimeOffset
            ' An unset DateTimeOffset equals Nothing, meaning the default 0001-01-01 value, so
            ' that default is read as "no GET recorded".
            If LastGetSyncDateTime = Nothing Then
                dtoSyncEnd = LastPostSyncDateTime
            Else
                dtoSyncEnd = LastGetSyncDateTime
            End If

            ' When the end time is earlier than the request time, the duration runs up to the
            ' current local time instead. This covers a sync still in progress, whose recorded end
            ' comes from an earlier run.
            If dtoSyncEnd >= SyncRequestDateTime Then
                rtsSpan = dtoSyncEnd - SyncRequestDateTime
            Else
                rtsSpan = DateTime.Now() - SyncRequestDateTime
            End If

            ' The largest non-zero unit decides the format, and smaller units are always shown
            ' after it. For example, 1 day 2 h 3 m 4 s gives "1 days 2 hrs 3 mins 4 secs", exactly
            ' one hour gives "1 hrs 0 mins 0 secs", and 45 seconds gives "45 secs".
            If rtsSpan.Days > 0 Then
                retStr = String.Format("{0:%d} days {0:%h} hrs {0:%m} mins {0:%s} secs", rtsSpan)
            ElseIf rtsSpan.Hours > 0 Then
                retStr = String.Format("{0:%h} hrs {0:%m} mins {0:%s} secs", rtsSpan)
            ElseIf rtsSpan.Minutes > 0 Then
                retStr = String.Format("{0:%m} mins {0:%s} secs", rtsSpan)
            Else
                retStr = String.Format("{0:%s} secs", rtsSpan)
            End If
            Return retStr
        End Get
    End Property

    <Cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property StatusChangedEventHasListener As Boolean
        Get
            ' StatusChangedEvent is the delegate field that Visual Basic generates for the event,
            ' and it is Nothing while no handler is attached.
            Return If(StatusChangedEvent Is Nothing, False, True)
        End Get
    End Property

#End Region


#Region "Private Properties"

    Private _ID As Long
    Private _FullClassName As String = ""
    Private _SyncDirectionParamID As Integer
    Private _SyncDirectionText As String
    Private _Source As String
    Private _Destination As String
    Private _BothWayFlag As Boolean
    Private _ChunkSizeGET As Integer
    Private _ChunkSizePOST As Integer
    Private _SyncRequestDateTime As DateTimeOffset
    Private _LastUpdated As DateTimeOffset

    Private _SyncConfigType As Enums.SyncConfigType
    Private _SyncClassType As String
    ''' <summary>
    ''' The list fields start as empty lists rather than Nothing, so callers can add to them and
    ''' count them without assigning first.
    ''' </summary>
    Private _SyncColumns As List(Of String) = New List(Of String)
    Private _SyncConfigObject As Object
    Private _SyncConfigObjectType As Type
    Private _SyncConfigClassMethod As ISyncConfigMethod
    Private _SyncConfigClassAttributes As Cls_Sync.Table
    Private _SyncConfigClassFields As List(Of Cls_Sync.ClassField) = New List(Of Cls_Sync.ClassField)
    Private _SyncConfigStatus As Enums.SyncConfigStatus
    Private _SyncConfigProcesses As List(Of cls_SyncConfigProcess) = New List(Of cls_SyncConfigProcess)
    Private _SyncStatus As Enums.SyncStatus
    Private _SyncResults As List(Of Cls_Sync.SyncResult) = New List(Of Cls_Sync.SyncResult)
    Private _SyncConfigDependantClasses As List(Of cls_SyncConfig) = New List(Of cls_SyncConfig)
    Private _SyncConfigErrors As List(Of ClassFieldError) = New List(Of ClassFieldError)
    Private _Active As Boolean
    Private _RecordsUpdated As Integer
    Private _ValidationCompleted As Boolean

    Private _LastGetSyncDateTime As DateTimeOffset
    ''' <summary>
    ''' Starting these nullable fields at a value rather than Nothing keeps the .Value reads in
    ''' their getters from throwing on a fresh instance.
    ''' </summary>
    Private _LastGetSyncGUID As Nullable(Of Guid) = Guid.Empty
    Private _LastPostSyncDateTime As DateTimeOffset
    Private _LastPostSyncGUID As Nullable(Of Guid) = Guid.Empty
    ''' <summary>
    ''' These two start at 0, as the GUID fields above start empty: a new configuration has synced nothing yet.
    ''' </summary>
    Private _LastPostSyncID As Nullable(Of Long) = 0
    Private _LastGetSyncID As Nullable(Of Long) = 0

    Private _WarehouseId As Long
    Private _WarehouseCode As String
    Private _SyncInterval As Decimal
    Private _UpdateDateTimeOffset As DateTimeOffset
    Private _IsLookupDependancy As Boolean

#End Region


    ''' <summary>
    ''' Uses reflection to return the enum member's DescriptionAttribute text, falling back to the
    ''' member name. The value must be a defined member, because the lookup finds the field by the
    ''' name that ToString returns. For example, a member marked with the description "Not valid"
    ''' gives "Not valid", and an unmarked member gives its own name.
    ''' </summary>
    Private Function GetEnumDescription(ByVal value As [Enum]) As String

        Dim fi As System.Reflection.FieldInfo = value.GetType().GetField(value.ToString())
        Dim attributes As DescriptionAttribute() = DirectCast(fi.GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())

        If attributes IsNot Nothing AndAlso attributes.Length > 0 Then
            Return attributes(0).Description
        Else
            Return value.ToString()
        End If
    End Function


    ''' <summary>
    ''' By default an error is skipped when one with the same message already exists, compared
    ''' without regard to case. For example, with "Missing column" already present, a new "MISSING
    ''' COLUMN" is dropped. Passing True for allowMessageToBeDuplicated always appends the error.
    ''' Every added error makes SyncConfigStatus Invalid.
    ''' </summary>
    Public Sub AddError(ByVal syncConfigError As ClassFieldError, Optional ByVal allowMessageToBeDuplicated As Boolean = False)
        If allowMessageToBeDuplicated = True Then
            _SyncConfigErrors.Add(syncConfigError)
        Else
            If SyncConfigErrors.Where(Function(m) m.Message.ToUpper = syncConfigError.Message.ToUpper).ToList().Count = 0 Then
                _SyncConfigErrors.Add(syncConfigError)
            End If
        End If
    End Sub


End Class
