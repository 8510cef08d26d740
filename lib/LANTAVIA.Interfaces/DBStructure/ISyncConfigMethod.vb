' Declares how one kind of data is pulled from and pushed into databases in chunks, with progress
' tracked by the last synced date, GUID or ID. Reading goes through GetSelectDataset or
' GetDataToSync. Both take the chunk size, those three last-synced markers and a filter list, and
' return a cls_Sync.SyncResult. Writing goes through SyncUpdate and the GetSQL_Update builders.
' The bSyncByID flag runs through reading, writing and SQL building alike.
Imports LANTAVIA.Entities

Namespace Global.LANTAVIA.Interfaces

    ''' <summary>
    ''' How one kind of synchronised data is read, written and tracked between databases
    ''' (DBStructure.clsSync for tables, DBStructure.cls_ParamSync for parameters). Compiled in
    ''' DBStructure, whose cls_SyncConfig it names.
    ''' </summary>
    Public Interface ISyncConfigMethod
        Function GetSelectDataset(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncID As Long, ByVal syncFilters As List(Of cls_Sync.SyncFilter), ByVal lastSyncDate As DateTimeOffset, ByVal dteProcessStartTime As DateTimeOffset, ByVal bSyncByID As Boolean) As cls_Sync.SyncResult
        ''' <summary>
        ''' The two overloads differ at positions eight and nine: Boolean then DateTimeOffset here,
        ''' the reverse in the next one, and calls are resolved by those types. Called with eight
        ''' arguments, only this overload fits, and dteProcessStartTime takes the default
        ''' DateTimeOffset.
        ''' </summary>
        Function GetDataToSync(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncID As Long, ByVal syncFilters As List(Of cls_Sync.SyncFilter), ByVal lastSyncDateTime As DateTimeOffset, ByVal bSyncByID As Boolean, Optional ByVal dteProcessStartTime As DateTimeOffset = Nothing) As cls_Sync.SyncResult
        Function GetDataToSync(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig, ByVal chunkSize As Integer, ByVal lastSyncGUID As Guid, ByVal lastSyncID As Long, ByVal syncFilters As List(Of cls_Sync.SyncFilter), ByVal lastSyncDateTime As DateTimeOffset, ByVal dteProcessStartTime As DateTimeOffset, ByVal bSyncByID As Boolean) As cls_Sync.SyncResult
        Function SyncUpdate(ByVal typConnection As IConnectionVars, ByVal dsData As DataSet, ByVal syncConfig As DBStructure.cls_SyncConfig, ByVal bSyncByID As Boolean) As List(Of cls_Sync.SyncResult)
        Function GetSQL_Update(ByVal typConnection As IConnectionVars, ByVal row As DataRow, ByVal syncConfig As DBStructure.cls_SyncConfig, ByVal bSyncByID As Boolean) As String
        Function GetSQL_Update(ByVal typConnection As IConnectionVars, ByVal params As DataTable, ByVal row As DataRow, ByVal syncConfig As DBStructure.cls_SyncConfig, ByVal bSyncByID As Boolean) As String
        ''' <summary>
        ''' The join builder is passed ByRef, so besides returning SQL the implementation can add to
        ''' it or replace it outright.
        ''' </summary>
        Function GetSQL_Get2PartKeyGUID(ByVal classField As cls_Sync.ClassField, ByVal syncConfig As DBStructure.cls_SyncConfig, ByRef stbExtraJoins As System.Text.StringBuilder, ByVal typConnection As IConnectionVars) As String
        Function CheckSQLColumnsExists(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig) As cls_Sync.SyncResult
        Function GetDBVersion(ByVal typConnection As IConnectionVars) As Decimal
        ''' <summary>
        ''' A True result marks the server and client versions as invalid, so callers continue only
        ''' on False.
        ''' </summary>
        Function IsDBVersionInValid(ByVal serverVersion As Decimal, ByVal clientVersion As Decimal) As Boolean
        ''' <summary>
        ''' Six setters cover the Get and Post directions, each by date-time, GUID and ID, matching
        ''' the three markers the read methods take.
        ''' </summary>
        Sub UpdateLastGetSyncDateTime(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig)
        Sub UpdateLastGetSyncGUID(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig)
        Sub UpdateLastGetSyncID(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig)
        Sub UpdateLastPostSyncDateTime(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig)
        Sub UpdateLastPostSyncGUID(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig)
        Sub UpdateLastPostSyncID(ByVal typConnection As IConnectionVars, ByVal syncConfig As DBStructure.cls_SyncConfig)
    End Interface

End Namespace
