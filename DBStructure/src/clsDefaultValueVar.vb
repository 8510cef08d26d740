Imports System.Collections.Concurrent

''' <summary>
''' Reads client preference defaults for one group. The table itself is shared by every instance
''' through a process-wide cache keyed "DbName:GroupName", and is reloaded when older than 60
''' minutes or when the last load failed.
''' </summary>
Public Class clsDefaultValueVar

    ' Here is an example of an optimal caching class! 
    ' Key is DB Name: Client Preference Group Name, Collection is the datatable of prefs, LastUpdate is last check against db, FailedToLoadPrefs is a flag indicating we should reimport
    ' NOTE, this is using a concurrent dictionary that supports multitasking speedups in any future  application changes.  Any mulithreading learning/understanding is available in solution that we 
    ' avoid shared variables
    ''' <summary>
    ''' The MANIFEST group's setting that turns tracking of transport packages on.
    ''' </summary>
    Public Const Default_Manifest_TRACK_TRANSPORT_PACKAGES As String = "TRACK_TRANSPORT_PACKAGES"

    Private Class cls_CachedPrefs
        ''' <summary>
        ''' Nothing when FailedToLoadPrefs is True.
        ''' </summary>
        Public tblPrefs As DataTable
        Public sDbName As String
        Public sGroupName As String
        Public LastUpdateCheck As Date
        Public FailedToLoadPrefs As Boolean
    End Class

    ''' <summary>
    ''' Shared by all instances. Under contention GetOrAdd may run its load function more than once,
    ''' but only one result is stored.
    ''' </summary>
    Private Shared _dicCachedPrefs As New ConcurrentDictionary(Of String, cls_CachedPrefs)


   
    Private _sGroupName As String
    ''' <summary>
    ''' Fallback part of the cache key, used when the connection has no connector at read time.
    ''' </summary>
    Private _sDBName As String

    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars

    Public Property Connection() As LANTAVIA.Interfaces.IConnectionVars
        Get
            Return _typConnection
        End Get
        Set(ByVal value As LANTAVIA.Interfaces.IConnectionVars)
            _typConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Without a connector nothing is loaded and the database name stays Nothing, so the cache key
    ''' becomes ":" followed by the group name.
    ''' </summary>
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sClientPreferencesGroupNameCode As String)

        Try
            _sGroupName = sClientPreferencesGroupNameCode

            If typConnection.dbcConnector IsNot Nothing Then
                _sDBName = typConnection.dbcConnector.DatabaseName
            End If

            _typConnection = typConnection

            If typConnection.dbcConnector IsNot Nothing Then
                LoadCachedPrefs(typConnection, sClientPreferencesGroupNameCode)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new cache entry from the database without touching the dictionary; on an exception
    ''' it returns Nothing.
    ''' </summary>
    Private Function LoadCachedPrefs(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sGroupName As String) As cls_CachedPrefs
        Try


            Dim dvPrefs As New DataView

            'Load prefs for the first time or refresh here
            'Get dataview of prefs stored to db
            Dim lngParamID As Long = clsParamVar.GetClass(typConnection, "CLIENT_PREFERENCES_GROUPNAME", LANTAVIA.Enums.ReturnTypes.Code, sGroupName, False).ID
            dvPrefs = clsClientPreferences.GetClientPreferencesDataview(typConnection, lngParamID, True)

            ' Create an object to hold cache info
            Dim PrefInfo As New cls_CachedPrefs
            If typConnection.dbcConnector IsNot Nothing Then
                ' The cast requires the connector to be DBConnector.SQLServer; any other type
                ' throws and no entry is returned.
                PrefInfo.sDbName = CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
            End If
            PrefInfo.sGroupName = sGroupName

            ' Stamped even when the load fails; FailedToLoadPrefs then forces a retry on every
            ' read regardless of age.
            PrefInfo.LastUpdateCheck = Date.Now


            If dvPrefs Is Nothing OrElse dvPrefs.Table Is Nothing Then
                'Load failure, so flag failure
                PrefInfo.FailedToLoadPrefs = True
            Else
                PrefInfo.tblPrefs = dvPrefs.Table
            End If

            Return PrefInfo
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    Private Function GetCachedPrefs(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sGroupName As String) As cls_CachedPrefs

        'Simplified caching of client preference data, now all calls to different fields will use the same loaded collection per 60 min or when reloaded outside of the class

        Try

            Dim sDbName As String = ""

            'Determine dbname - Each Company will share a cache
            If typConnection.dbcConnector IsNot Nothing Then
                sDbName = CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
            Else
                sDbName = _sDBName
            End If


            'Create unique name of DBname: Client Preference Group Name
            Dim sCacheName As String = ""
            ' For database "Sales" and group "INVOICE" the key is "Sales:INVOICE"; ResetGroup must
            ' build the same key to drop the entry. A missing key is loaded by GetOrAdd, and that
            ' fresh entry passes the age check below.
            sCacheName = sDbName + ":" + sGroupName

            'Determine Cached object exists? if not add it, if it does get the object so we can update it later (will need to update either way!)
            Dim TypCache As cls_CachedPrefs = _dicCachedPrefs.GetOrAdd(sCacheName, Function(skey) LoadCachedPrefs(typConnection, sGroupName))
            If TypCache Is Nothing Then
                _dicCachedPrefs.TryRemove(sCacheName, TypCache)
                Return Nothing
            End If


            'Determine if cache should be updated like we did before except here we update the cache AND as we just call the cachedprefs there is less code before we grab cached object

            ' Changed to 1 hour just like how we used to cache it when form was still open just leverage the dictionary better (no static variable check every time for cached item)
            If TypCache.LastUpdateCheck < Now.AddMinutes(-60) OrElse TypCache.FailedToLoadPrefs = True Then

                ' Loaded at 09:00, an entry read at 10:01 is reloaded. Without a connector a stale
                ' or failed entry is returned unchanged.
                If typConnection.dbcConnector IsNot Nothing Then

                    Dim TypNewCache As cls_CachedPrefs

                    'Update cached info for the same sGroupName
                    'Load prefs for the first time or refresh here
                    'Get dataview of prefs stored to db
                    TypNewCache = LoadCachedPrefs(typConnection, sGroupName)
                    If TypNewCache Is Nothing Then Return TypCache
                    ' Replaces the entry only if it is still the one read above; if another caller
                    ' already stored a newer one, this load is returned to this caller but not
                    ' stored.
                    _dicCachedPrefs.TryUpdate(sCacheName, TypNewCache, TypCache)

                    Return TypNewCache

                End If

            End If

            Return TypCache

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function



    ''' <summary>
    ''' Pass either preferences current ID or the active field (specified below) to have it evaluated
    ''' </summary>
    ''' <param name="sCode">The current group name id for your cached dataset (to get the data)</param>
    ''' <param name="eReturnField">Is either the "Default ID" (of default value selected) or "Active" which is either a 0 or 1, 0 is not active and 1 is active</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetValue(ByVal sCode As String, Optional ByVal eReturnField As LANTAVIA.Enums.EnumReturnValue = LANTAVIA.Enums.EnumReturnValue.DefaultValue) As String

        'Returns the Preference stored in the database, or an empty string if no preference has been given yet.

        Dim sClientPreferences As String = ""
        Dim dv As DataView

        Try

            ' Single quotes are doubled for the filter, so O'Neil becomes 'O''Neil'. Only exactly
            ' one matching row yields a value; zero or duplicate rows leave the empty default.
            Dim dt As DataTable = GetCachedPrefs(_typConnection, _sGroupName).tblPrefs

            'Get preferences
            dv = New DataView(dt)
            dv.RowFilter = " [FieldName] = '" & Replace(sCode, "'", "''") & "'"

            'DefaultValue is an (Integer) foreign key to a value in an array of values.
            'Actually the ID property of PreferenceValue records.
            'If possible, get the preference already stored to the database.

            If dv.Count = 1 Then
                ' A return field other than these three leaves the empty string.
                Select Case eReturnField
                    Case LANTAVIA.Enums.EnumReturnValue.ID
                        sClientPreferences = dv(0).Item("DefaultID").ToString

                    Case LANTAVIA.Enums.EnumReturnValue.Hide
                        sClientPreferences = dv(0).Item("Hide").ToString

                    Case LANTAVIA.Enums.EnumReturnValue.Mandatory
                        sClientPreferences = dv(0).Item("Mandatory").ToString
                End Select

            End If

            dv = Nothing

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sClientPreferences

    End Function

    Public Function GetValue_DefaultValue(ByVal sClientPreferencesName As String) As Long

        'Returns the Preference stored in the database, or '0' if it isn't yet preference has been given.

        Dim lClientPreferences As Long = 0
        Dim dv As DataView

        Try

            Dim dt As DataTable = GetCachedPrefs(_typConnection, _sGroupName).tblPrefs

            'Get preferences
            dv = New DataView(dt)
            dv.RowFilter = " [FieldName] = '" & Replace(sClientPreferencesName, "'", "''") & "'"

            'DefaultValue is an (Integer) foreign key to a value in an array of values.
            'Actually the ID property of PreferenceValue records.
            'If possible, get the preference already stored to the database.
            If dv.Count = 1 Then
                ' Val reads leading digits, so "12" gives 12, while an empty or non-numeric value
                ' gives 0.
                lClientPreferences = CLng(Val(dv(0).Item("DefaultID").ToString))
            End If

            dv = Nothing

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return lClientPreferences

    End Function

    Public Function GetValue_HideValue(ByVal sClientPreferencesName As String) As Boolean

        'Returns the Preference stored in the database
        Dim bClientPreferences As Boolean = False

        Dim dv As DataView

        Try

            Dim dt As DataTable = GetCachedPrefs(_typConnection, _sGroupName).tblPrefs

            'Get preferences
            dv = New DataView(dt)
            dv.RowFilter = " [FieldName] = '" & Replace(sClientPreferencesName, "'", "''") & "'"


            If dv.Count = 1 Then
                ' Val gives 0 for empty or non-numeric text, so only a nonzero number such as "1"
                ' yields True.
                bClientPreferences = CBool(IIf(Val(dv(0).Item("Hide").ToString) = 0, False, True))
            End If

            dv = Nothing

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bClientPreferences

    End Function

    Public Function GetValue_MandatoryValue(ByVal sClientPreferencesName As String) As Boolean

        'Returns the Preference stored in the database
        Dim bClientPreferences As Boolean = False

        Dim dv As DataView

        Try

            Dim dt As DataTable = GetCachedPrefs(_typConnection, _sGroupName).tblPrefs

            'Get preferences
            dv = New DataView(dt)
            dv.RowFilter = " [FieldName] = '" & Replace(sClientPreferencesName, "'", "''") & "'"


            If dv.Count = 1 Then
                ' Same rule as Hide: only a nonzero number yields True.
                bClientPreferences = CBool(IIf(Val(dv(0).Item("Mandatory").ToString) = 0, False, True))
            End If

            dv = Nothing

        Catch ex As Exception

            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
        Return bClientPreferences

    End Function

    Public Shared Function ResetGroup(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sGroupName As String) As Boolean


        ' For when Client resets individual preference sets under Settings - Clearing manage preferences - Reset Group Button
        'This force drops the cached data set for the currently selected group so that it is automatically reloaded on the next preference activation

        Dim bOK As Boolean = False

        Try

            ' Returns True even when no entry existed. The next read by any instance loads the
            ' group again through GetOrAdd.
            Dim dbName As String = typConnection.dbcConnector.DatabaseName

            'Create unique name of DBname: Client Preference Group Name
            'Drop from cache
            Dim typRemoved As cls_CachedPrefs = Nothing
            _dicCachedPrefs.TryRemove(dbName + ":" + sGroupName, typRemoved)


            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bOK

    End Function
End Class
