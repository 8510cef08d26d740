' Describes one SyncConfigProcess row: a method to run for a sync configuration, on a host and in
' a run mode, in sequence order. The cls_Sync attributes name the table and give per-member
' settings such as the column name and ID lookup table; the computed and runtime members are
' marked Sync:=False. The stored dotted method name is split on demand into assembly, class and
' method parts. The type, object, description and enum properties are plain stored values with no
' logic here. A nested disposable type carries a named DataSet.
Imports LANTAVIA.Entities


<cls_Sync.Table("SyncConfigProcess", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_SyncConfigProcess : Inherits cls_Sync

    ''' <summary>
    ''' Client is 1 and Server is 2. The Host property reads 0, which matches neither member, until
    ''' it is set.
    ''' </summary>
    Public Enum SyncHost
        Client = 1
        Server
    End Enum

    Public Enum SyncRunMode
        PreSync = 1
        PostSync
    End Enum

    <cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <cls_Sync.Field(Sync:=True, DependantClass:="cls_SyncConfig", GUIDLookup:=True, GUIDLookupTable:="SyncConfig", UseParentFilter:=True, IgnoreValidation:=True)>
    Public SyncConfigId As Long

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SYNCCONFIG_PROCESS_HOST")>
    Public HostId As Long

    <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.SYNCCONFIG_RUN_MODES")>
    Public RunModeId As Long

    <cls_Sync.Field(Sync:=True)>
    Public SequenceNo As Integer

    ''' <summary>
    ''' The MethodName column holds the whole dotted string, while the MethodName property below
    ''' returns only its last part.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DBFieldName:="MethodName")>
    Public FullMethodName As String = ""

    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property MethodAssemblyName() As String
        Get
            ' "Lib.Tools.Run" gives Lib here, Lib.Tools from MethodClassName and Run from
            ' MethodName. An empty name, or one with fewer or more than two dots, gives an empty
            ' string from all three.
            Dim sSE() As String = FullMethodName.Split(".")

            If sSE.Length <> 3 Then
                Return String.Empty
            Else
                Return sSE(0)
            End If
        End Get
    End Property

    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property MethodClassName() As String
        Get
            Dim sSE() As String = FullMethodName.Split(".")

            If sSE.Length <> 3 Then
                Return String.Empty
            Else
                Return sSE(0) & "." & sSE(1)
            End If
        End Get
    End Property

    <cls_Sync.Field(Sync:=False)>
    Public ReadOnly Property MethodName() As String
        Get
            Dim sSE() As String = FullMethodName.Split(".")

            If sSE.Length <> 3 Then
                Return String.Empty
            Else
                Return sSE(2)
            End If
        End Get
    End Property

    <cls_Sync.Field(Sync:=False)>
    Public Property MethodType As Type
        Get
            Return _MethodType
        End Get
        Set(ByVal Value As Type)
            _MethodType = Value
        End Set
    End Property
    Private _MethodType As Type

    <cls_Sync.Field(Sync:=False)>
    Public Property MethodObject As Object
        Get
            Return _MethodObject
        End Get
        Set(ByVal Value As Object)
            _MethodObject = Value
        End Set
    End Property
    Private _MethodObject As Object

    <cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    ''' <summary>
    ''' Pairs a name with a DataSet that each instance creates for itself and releases when
    ''' disposed.
    ''' </summary>
    Public Class SyncConfigProcessParameter : Implements IDisposable
        Public Name As String
        Public Data As New DataSet

        Private disposedValue As Boolean = False        ' To detect redundant calls

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
            End If

            Me.disposedValue = True
        End Sub

        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)

            ' The DataSet is released here, after Dispose(True), because Dispose(disposing) only
            ' sets the flag.
            If Data Is Nothing = False Then
                Data.Dispose()
            End If
        End Sub

    End Class

    <cls_Sync.Field(Sync:=False)>
    Public Property RunModeDescription As String
        Get
            Return _RunModeDescription
        End Get
        Set(value As String)
            _RunModeDescription = value
        End Set
    End Property
    Private _RunModeDescription As String

    ''' <summary>
    ''' Defaults to 0, outside both SyncRunMode members, until it is set.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public Property RunMode As SyncRunMode
        Get
            Return _RunMode
        End Get
        Set(value As SyncRunMode)
            _RunMode = value
        End Set
    End Property
    Private _RunMode As SyncRunMode

    <cls_Sync.Field(Sync:=False)>
    Public Property HostDescription As String
        Get
            Return _HostDescription
        End Get
        Set(value As String)
            _HostDescription = value
        End Set
    End Property
    Private _HostDescription As String

    <cls_Sync.Field(Sync:=False)>
    Public Property Host As SyncHost
        Get
            Return _Host
        End Get
        Set(value As SyncHost)
            _Host = value
        End Set
    End Property
    Private _Host As SyncHost

End Class
