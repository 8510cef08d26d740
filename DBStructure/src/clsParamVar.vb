' Serves lookups into named parameter lists from an in-memory cache, so repeated reads hit memory
' rather than the database. Each list getter asks GetCachedParameters for the DataTable cached
' under "database:list name", which LoadCachedParameters fills through the connection's
' ManageParameters object. The getter then applies a DataView row filter, which in most methods
' ends with a Param = test, and either reads the first matching row or copies the matches into a
' new DataSet. Entries reload after 30 minutes or after a failed load. Reset drops one entry or
' all of them, and the bForceReloadParam flag calls Reset first. Two separate caches map Param and
' ParamDescHeader IDs to names; they are filled by direct SQL and never expire.
Option Explicit On

Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports System.Collections.Concurrent

''' <summary>
''' All members are Shared, so the caches below form one set per process, shared by every connection
''' and thread.
''' </summary>
Public Class clsParamVar
    ''' <summary>
    ''' Parameter lists the transport classes open by these names (the same lists clsParamName
    ''' holds; CAT_MANIFEST is the MANIFEST client-preference group).
    ''' </summary>
    Public Const CAT_TRCK_STAT As String = clsParamName.TrackingStatus
    Public Const CAT_TRCK_LOC As String = clsParamName.TrackingLocation
    Public Const CAT_OFFSITE_TYPE As String = clsParamName.OffsiteType
    Public Const CAT_FREIGHT_TYPE As String = clsParamName.FreightType
    Public Const CAT_TRNS_PKG_STATUS As String = clsParamName.TransportPackageStatus
    Public Const CAT_MANIFEST As String = "MANIFEST"

    ''' <summary>
    ''' Database name from the last GetCachedParameters call that had a connector. It builds the
    ''' cache key when a connection arrives without a connector, so such calls still read the entry
    ''' cached for that database.
    ''' </summary>
    Private Shared _sDBName As String

    ' Generic cached parameter class
    Private Class cls_CachedParameters
        ''' <summary>
        ''' Nothing when the load failed. Otherwise it holds the whole table returned for the list,
        ''' which the getters filter again by Param.
        ''' </summary>
        Public tblParams As DataTable
        Public sDbName As String
        Public sParamName As String
        ''' <summary>
        ''' Set when the entry is built; GetCachedParameters reloads the entry once this is more
        ''' than 30 minutes old.
        ''' </summary>
        Public LastUpdateCheck As DateTime
        ''' <summary>
        ''' True makes the next GetCachedParameters call retry the load, provided a connector is
        ''' available.
        ''' </summary>
        Public FailedToLoadParam As Boolean
    End Class

    ''' <summary>
    ''' List cache keyed by database name, a colon and the list name, for example "DB1:MANIFEST".
    ''' </summary>
    Private Shared _dicCachedParams As New ConcurrentDictionary(Of String, cls_CachedParameters)
    ''' <summary>
    ''' ParamDescHeader names keyed by database name, a colon and the ID. Filled once per key and
    ''' cleared by neither Reset.
    ''' </summary>
    Private Shared _dicParamDescNames As New ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Param names keyed like the description cache. Filled once per key and cleared by neither
    ''' Reset.
    ''' </summary>
    Private Shared _dicParamNames As New ConcurrentDictionary(Of String, String)

    ''' <summary>
    ''' Builds a fresh cache entry for one list and never throws. A failure is reported to the
    ''' handler and turned into an entry flagged FailedToLoadParam, so the cache retries later.
    ''' </summary>
    Private Shared Function LoadCachedParameters(
                ByVal typConnection As IConnectionVars,
                ByVal sParamName As String) As cls_CachedParameters

        Try
            Dim dvCachedParameters As DataView = New DataView()

            ' Fallback - In case ManageParameters was not initially initialized
            If typConnection.prmParameters Is Nothing Then
                ' Creating the manager here lets a connection that never set one still load lists.
                ' Later calls on the same connection, such as PopulateParam in GetClass, then find
                ' it set.
                typConnection.prmParameters = New ManageParameters.clsManageParameters
                typConnection.prmParameters.CentralHandler = typConnection.chlHandler
            End If

            dvCachedParameters = typConnection.prmParameters.GetParamDataView(sParamName, False, False)

            Dim CachedParameters As New cls_CachedParameters()
            ' The cast expects the SQL Server connector; any other connector type throws here and
            ' ends in the Catch as a failed entry.
            CachedParameters.sDbName = CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
            CachedParameters.sParamName = sParamName
            CachedParameters.LastUpdateCheck = DateTime.Now

            ' A missing view or table is recorded as a failure rather than cached as an empty
            ' list, so the next request loads it again.
            If dvCachedParameters Is Nothing OrElse dvCachedParameters.Table Is Nothing Then
                CachedParameters.FailedToLoadParam = True
            Else
                CachedParameters.tblParams = dvCachedParameters.Table
            End If

            LoadCachedParameters = CachedParameters

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' This entry has neither sDbName nor a table, but its flag still forces a reload on
            ' the next request.
            LoadCachedParameters = New cls_CachedParameters With {.sParamName = sParamName, .LastUpdateCheck = DateTime.Now, .FailedToLoadParam = True}
        End Try

    End Function

    ''' <summary>
    ''' Returns the cache entry for the list, loading it on first use and reloading it when stale or
    ''' failed. On an unexpected error it reports the error and returns Nothing.
    ''' </summary>
    Private Shared Function GetCachedParameters(
                ByVal typConnection As IConnectionVars,
                ByVal sParamName As String) As cls_CachedParameters

        Try
            Dim sDbName As String = ""
            If typConnection.dbcConnector Is Nothing Then
                sDbName = _sDBName
            Else
                sDbName = CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
            End If

            ' Stored even when it came from the fallback, so the remembered name changes only when
            ' a connector supplies a new one.
            _sDBName = sDbName

            Dim sCacheKey As String = ""
            ' Use the shared database ID so we query Param even if the Parameters connection is for another DB
            sCacheKey = sDbName & ":" & sParamName

            Dim CachedParameters As cls_CachedParameters
            ' GetOrAdd may run the loader more than once if two threads miss the same key
            ' together, but only one result is kept in the dictionary.
            CachedParameters = _dicCachedParams.GetOrAdd(sCacheKey,
                     Function(skey)
                         ' the following function will be invoked when the sKey key does not exist
                         Return LoadCachedParameters(typConnection, sParamName)
                     End Function
                    )

            ' reload the parameters if caching is over 30 minutes or if the parameter was not loaded
            If CachedParameters.LastUpdateCheck < Now.AddMinutes(-30) OrElse CachedParameters.FailedToLoadParam Then
                ' Without a connector nothing can be reloaded, so a stale or failed entry is
                ' returned as is; a failed entry has tblParams Nothing.
                If Not typConnection.dbcConnector Is Nothing Then
                    ' Example: an entry checked 31 minutes ago is older than Now minus 30 minutes
                    ' and is reloaded, while one checked 29 minutes ago is served from memory.
                    Dim ReloadedCachedParameters As cls_CachedParameters
                    ReloadedCachedParameters = LoadCachedParameters(typConnection, sParamName)

                    ' TryUpdate replaces the entry only if it is still the object read above. If
                    ' another thread has already swapped it, that newer entry stays, or if the key
                    ' was reset in between, nothing is stored. Either way this call returns its
                    ' own reload.
                    _dicCachedParams.TryUpdate(sCacheKey, ReloadedCachedParameters, CachedParameters)
                    GetCachedParameters = ReloadedCachedParameters
                    Return GetCachedParameters
                End If
            End If

            GetCachedParameters = CachedParameters
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Reads the value through GetValue and maps only the exact text "1" to True. "0", "True", an
    ''' empty result or any error give False, because this method catches what GetValue rethrows.
    ''' </summary>
    Public Shared Function GetFlag(ByVal typConnection As IConnectionVars,
                                   ByVal sParamName As String,
                                   ByVal eSearchField As ReturnTypes,
                                   ByVal objSearchValue As Object,
                                   Optional ByVal eReturnField As ReturnTypes = ReturnTypes.ID,
                                   Optional bForceReloadParam As Boolean = False) As Boolean
        GetFlag = False
        Try
            Dim sValue As String = ""
            sValue = GetValue(typConnection, sParamName, eSearchField, objSearchValue, eReturnField, bForceReloadParam).ToString
            If sValue <> "" Then
                GetFlag = CBool(sValue = "1")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, the eReturnField column of the first cached row whose eSearchField column
    ''' equals objSearchValue. Gives String.Empty when the value is Nothing or no row matches, and
    ''' reports then rethrows any error.
    ''' </summary>
    Public Shared Function GetValue(ByVal typConnection As IConnectionVars,
                                    ByVal sParamName As String,
                                    ByVal eSearchField As ReturnTypes,
                                    ByVal objSearchValue As Object,
                                    Optional ByVal eReturnField As ReturnTypes = ReturnTypes.ID,
                                    Optional bForceReloadParam As Boolean = False,
                                    Optional bActiveOnly As Boolean = False) As String


        GetValue = String.Empty

        Try
            If objSearchValue Is Nothing Then Exit Function
            ' Dropping the entry makes GetCachedParameters load it again. This is skipped without
            ' a connector, because Reset needs the database name from it.
            If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)
            Dim dbcMain = typConnection.dbcConnector
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            Dim sCondition As String = ""

            ' The cached table is loaded for this one list, yet the filter still adds a Param
            ' test, so only rows of the requested list can match.
            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            sCondition = eSearchField.ToString & " = "
            ' Numeric types are appended unquoted. For example, an Int32 42 gives "ID =
            ' 42". All other types go through Str2RowFilter.
            Select Case objSearchValue.GetType.Name.ToUpper
                Case "STRING"
                    sCondition = sCondition & typConnection.dbcConnector.Str2RowFilter(objSearchValue)
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG"
                    sCondition = sCondition & objSearchValue
                Case Else
                    ' Dates, booleans and other non-numeric types are passed to Str2RowFilter in
                    ' the same way as strings.
                    sCondition = sCondition & typConnection.dbcConnector.Str2RowFilter(objSearchValue)
            End Select

            ' The filter is a plain chain of AND terms, so appending this clause without
            ' parentheses keeps its meaning.
            If bActiveOnly = True Then
                sCondition = sCondition & " AND Active = 1 "
            End If

            sCondition = sCondition & " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvwParams.RowFilter = sCondition

            ' With several matches the first row in view order wins; no sort is set, so that is
            ' the order of the cached table.
            If dvwParams.Count > 0 Then
                GetValue = dvwParams(0).Item(eReturnField.ToString).ToString
            End If

            dvwParams = Nothing

        Catch ex As Exception
            Dim sAddErrorInfo As String = ""
            sAddErrorInfo = ex.Message.ToString & ", " & "SearchValue: " & eSearchField.ToString & "=" & objSearchValue.ToString & ", Stack:" & Environment.StackTrace.ToString
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sAddErrorInfo, MsgBoxStyle.Critical)
            ' Throw passes the original exception on after the handler has logged it with the
            ' search field and value.
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Same lookup driven by a caller-written row filter, which must use DataView filter syntax
    ''' with its values already quoted.
    ''' </summary>
    Public Shared Function GetValue(ByVal typConnection As IConnectionVars,
                                     ByVal sParamName As String,
                                     ByVal sRowFilter As String,
                                     Optional ByVal eReturnField As ReturnTypes = ReturnTypes.ID
                                     ) As String

        GetValue = String.Empty

        Try
            Dim dbcMain = typConnection.dbcConnector
            Dim tblParams As DataTable
            Dim dvwParams As DataView

            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            ' AND binds tighter than OR in a row filter. A filter such as "A = 1 OR B = 2"
            ' therefore gets the Param test only on its second term unless the caller wraps it in
            ' parentheses.
            sRowFilter = sRowFilter & " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvwParams.RowFilter = sRowFilter

            If dvwParams.Count > 0 Then
                GetValue = dvwParams(0).Item(eReturnField.ToString).ToString
            End If

            dvwParams = Nothing

        Catch ex As Exception
            Dim sAddErrorInfo As String = ""
            sAddErrorInfo = ex.Message.ToString & ", " & "ParamName: " & sParamName.ToString & ", " & "RowFilter: " & sRowFilter.ToString & ", Stack:" & Environment.StackTrace.ToString
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sAddErrorInfo, MsgBoxStyle.Critical)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Returns the eReturnField column of the first match as a Decimal, defaulting to NumField1.
    ''' The result is 0 when the search value is Nothing, nothing matches or any error occurs, since
    ''' errors are reported but not rethrown.
    ''' </summary>
    Public Shared Function GetNumericValue(ByVal typConnection As IConnectionVars,
                                           ByVal sParamName As String,
                                           ByVal eSearchField As ReturnTypes,
                                           ByVal sSearchValue As String,
                                           Optional ByVal eReturnField As ReturnTypes = ReturnTypes.NumField1,
                                           Optional bForceReloadParam As Boolean = False,
                                           Optional bActiveOnly As Boolean = False) As Decimal
        Dim dblValue As Decimal
        ' Reset runs before the Try, but Reset catches its own errors, so a failed reset does not
        ' escape.
        If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)

        Try
            If sSearchValue Is Nothing Then Exit Function
            Dim dbcMain = typConnection.dbcConnector
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            Dim sCondition As String = ""

            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            sCondition = eSearchField.ToString & " = "
            ' sSearchValue is declared String, so its type name is always STRING and the value
            ' always goes through Str2RowFilter.
            Select Case sSearchValue.GetType.Name.ToUpper
                Case "STRING"
                    sCondition = sCondition & typConnection.dbcConnector.Str2RowFilter(sSearchValue)
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG"
                    sCondition = sCondition & sSearchValue
                Case Else
                    sCondition = sCondition & typConnection.dbcConnector.Str2RowFilter(sSearchValue)
            End Select

            If bActiveOnly = True Then
                sCondition = sCondition & " AND Active = 1 "
            End If

            sCondition = sCondition & " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvwParams.RowFilter = sCondition

            If dvwParams.Count > 0 Then
                ' CDec throws on DBNull or non-numeric text; the Catch then leaves the result at
                ' 0.
                dblValue = CDec(dvwParams(0).Item(eReturnField.ToString))
            End If

            dvwParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dblValue

    End Function
    ''' <summary>
    ''' Date counterpart of GetNumericValue, defaulting to DateField1. With no match, a Nothing
    ''' search value or an error it returns the default Date value, Date.MinValue.
    ''' </summary>
    Public Shared Function GetDateTimeValue(ByVal typConnection As IConnectionVars,
                                            ByVal sParamName As String,
                                            ByVal eSearchField As ReturnTypes,
                                            ByVal sSearchValue As String,
                                            Optional ByVal eReturnField As ReturnTypes = ReturnTypes.DateField1,
                                            Optional bForceReloadParam As Boolean = False,
                                            Optional bActiveOnly As Boolean = False) As Date
        Dim dtValue As Date
        If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)

        Try
            If sSearchValue Is Nothing Then Exit Function
            Dim dbcMain = typConnection.dbcConnector
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            Dim sCondition As String = ""

            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            sCondition = eSearchField.ToString & " = "
            Select Case sSearchValue.GetType.Name.ToUpper
                Case "STRING"
                    sCondition = sCondition & typConnection.dbcConnector.Str2RowFilter(sSearchValue)
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG"
                    sCondition = sCondition & sSearchValue
                Case Else
                    sCondition = sCondition & typConnection.dbcConnector.Str2RowFilter(sSearchValue)
            End Select

            If bActiveOnly = True Then
                sCondition = sCondition & " AND Active = 1 "
            End If

            sCondition = sCondition & " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvwParams.RowFilter = sCondition

            If dvwParams.Count > 0 Then
                ' CDate throws on DBNull, so a matching row with an empty date column also yields
                ' the default value.
                dtValue = CDate(dvwParams(0).Item(eReturnField.ToString))
            End If

            dvwParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return dtValue

    End Function
    ''' <summary>
    ''' Numeric version of the row-filter GetValue, returning 0 when nothing matches. Unlike
    ''' GetNumericValue it rethrows errors, including a CDec failure on the found value.
    ''' </summary>
    Public Shared Function GetNumericValueByRowFilter(ByVal typConnection As IConnectionVars,
                                                      ByVal sParamName As String,
                                                      ByVal sRowFilter As String,
                                                      Optional ByVal eReturnField As ReturnTypes = ReturnTypes.ID) As Decimal

        GetNumericValueByRowFilter = 0

        Try
            Dim dbcMain = typConnection.dbcConnector
            Dim tblParams As DataTable
            Dim dvwParams As DataView

            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            ' The parenthesis rule of the row-filter GetValue applies here too when the caller's
            ' filter contains OR.
            sRowFilter = sRowFilter & " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)

            dvwParams.RowFilter = sRowFilter

            If dvwParams.Count > 0 Then
                GetNumericValueByRowFilter = CDec(dvwParams(0).Item(eReturnField.ToString))
            End If

            dvwParams = Nothing

        Catch ex As Exception
            Dim sAddErrorInfo As String = ""
            sAddErrorInfo = ex.Message.ToString & ", " & "ParamName: " & sParamName.ToString & ", " & "RowFilter: " & sRowFilter.ToString & ", Stack:" & Environment.StackTrace.ToString
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, sAddErrorInfo, MsgBoxStyle.Critical)
            Throw
        End Try

    End Function
    ''' <summary>
    ''' Maps a list entry ID to the integer held in eEnumField; -9999 marks no match or a caught
    ''' error.
    ''' </summary>
    Public Shared Function GetEnum(ByVal typConnection As IConnectionVars,
                                   ByVal sParamName As String,
                                   ByVal lID As Long,
                                   Optional ByVal eEnumField As ReturnTypes = ReturnTypes.NumField1,
                                   Optional bForceReloadParam As Boolean = False) As Integer
        GetEnum = -9999
        If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)
        Try
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            ' Only ID is tested here, with no Param clause; the rows come from the entry cached
            ' for sParamName.
            dvwParams.RowFilter = "ID = " & lID

            If dvwParams.Count > 0 Then
                ' Val reads the leading number of the text and CInt rounds half to even. "3.5"
                ' gives 4, "2.5" gives 2 and "12abc" gives 12. An empty or DBNull column gives 0,
                ' which is a normal result distinct from -9999.
                GetEnum = CInt(Val(dvwParams(0).Item(eEnumField.ToString).ToString))
            End If

            dvwParams = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reverse of GetEnum: finds the first entry whose eEnumField equals eEnumValue and returns its
    ''' ID, or 0 when none matches or an error is caught.
    ''' </summary>
    Public Shared Function GetID(ByVal typConnection As IConnectionVars,
                                 ByVal sParamName As String,
                                 ByVal eEnumValue As Integer,
                                 Optional ByVal eEnumField As ReturnTypes = ReturnTypes.NumField1,
                                 Optional bForceReloadParam As Boolean = False) As Long
        GetID = 0L
        If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)
        Try
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            ' eEnumValue is an Integer and is appended unquoted; for example, NumField1 with 7
            ' adds "NumField1 = 7" after the Param test.
            dvwParams.RowFilter = "Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName) & "AND " & eEnumField.ToString & " = " & eEnumValue

            If dvwParams.Count > 0 Then
                GetID = CLng(Val(dvwParams(0).Item("ID").ToString))
            End If

            dvwParams = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Looks up the list entry whose ID equals lParamID. If the result has ID 0, the cached
    ''' list is dropped and the lookup is tried once more from a fresh load.
    ''' </summary>
    Public Shared Function GetClass(typConnection As IConnectionVars,
                                    ByVal sParamName As String,
                                    ByVal lParamID As Long,
                                    Optional bForceReloadParam As Boolean = False) As LANTAVIA.Entities.cls_Param
        GetClass = New LANTAVIA.Entities.cls_Param
        Try
            GetClass = GetClass(typConnection, sParamName, ReturnTypes.ID, lParamID, bForceReloadParam)

            ' Workaround for now
            If GetClass.ID = 0 Then
                ' Dropping the entry makes the second lookup load the list again, so an ID added
                ' after the list was cached can still be found. An ID that is really absent costs
                ' one extra load on every call.
                Reset(typConnection, sParamName)

                GetClass = GetClass(typConnection, sParamName, ReturnTypes.ID, lParamID, bForceReloadParam)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Builds the entity from the first row where eSearchField equals objSearchValue. With no
    ''' match, a DBNull value or an error, the caller gets the new cls_Param created at the start.
    ''' </summary>
    Public Shared Function GetClass(ByVal typConnection As IConnectionVars,
                                    ByVal sParamName As String,
                                    ByVal eSearchField As ReturnTypes,
                                    ByVal objSearchValue As Object,
                                    Optional bForceReloadParam As Boolean = False) As LANTAVIA.Entities.cls_Param

        GetClass = New LANTAVIA.Entities.cls_Param

        Try
            Dim dsParams As DataSet = GetDataset(typConnection, sParamName, eSearchField, objSearchValue, bForceReloadParam)

            ' The search overload of GetDataset returns Nothing for no match or DBNull, which
            ' leaves the default entity in place.
            If dsParams Is Nothing Then Exit Function

            If typConnection.prmParameters IsNot Nothing Then
                ' PopulateParam maps row 0 of the dataset's first table to the entity.
                GetClass = typConnection.prmParameters.PopulateParam(dsParams, 0)
            Else
                ' Returns an empty value to avoid an exception during Winforms validation
                GetClass = New LANTAVIA.Entities.cls_Param
                If dsParams IsNot Nothing AndAlso dsParams.Tables.Count > 0 AndAlso dsParams.Tables(0).Rows.Count > 0 Then
                    ' Only ID is copied in this branch; every other property keeps its default.
                    GetClass.ID = dsParams.Tables(0).Rows(0).Item("ID")
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function
    ''' <summary>
    ''' Returns one entity per active row matching sCondition, in cache order. On an error, the list
    ''' holds whatever entities were added before the failure.
    ''' </summary>
    Public Shared Function GetParamList_Condition(typConnection As IConnectionVars,
                                      ByVal sParamName As String,
                                      ByVal sCondition As String) As List(Of LANTAVIA.Entities.cls_Param)

        Dim lstParam As New List(Of LANTAVIA.Entities.cls_Param)

        Try
            ' True and False ask for active rows only and no Code sorting. GetDataset wraps the
            ' condition in parentheses before it adds the Active and Param tests.
            Dim dsParams As DataSet = GetDataset(typConnection, sParamName, True, False, sCondition)

            If dsParams Is Nothing Then Return lstParam

            For n = 0 To dsParams.Tables(0).Rows.Count - 1
                ' Uses the connection's parameter manager, which LoadCachedParameters creates if
                ' this connection had none when its list was loaded.
                lstParam.Add(typConnection.prmParameters.PopulateParam(dsParams, n))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstParam

    End Function

    ''' <summary>
    ''' Returns the list as the default view of a freshly copied table, so callers can filter or
    ''' sort it without touching the cache. Gives an empty DataView on failure.
    ''' </summary>
    Public Shared Function GetParamDataView(ByVal typConnection As IConnectionVars,
                                             ByVal sParamName As String,
                                             ByVal bActiveOnly As Boolean,
                                             ByVal bIncludeSorting As Boolean) As DataView

        GetParamDataView = New DataView

        Try
            Dim dsParams As DataSet = GetDataset(typConnection, sParamName, bActiveOnly, bIncludeSorting, False)

            ' The condition overload of GetDataset returns Nothing only after catching an error,
            ' so this branch reports the connector's last recorded error.
            If dsParams Is Nothing OrElse dsParams.Tables(0) Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                GetParamDataView = dsParams.Tables(0).DefaultView
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Copies the list rows matching an optional condition into a new DataSet whose single table is
    ''' named "Table"; the cached table itself is never handed out.
    ''' </summary>
    Public Shared Function GetDataset(ByVal typConnection As IConnectionVars,
                                      ByVal sParamName As String,
                                      ByVal bActiveOnly As Boolean,
                                      ByVal bIncludeSorting As Boolean,
                                      ByVal sCondition As String,
                                      Optional bForceReloadParam As Boolean = False) As DataSet

        GetDataset = Nothing
        If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)

        Try
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)
            ' Example: "Code = 'A'" with bActiveOnly becomes "(Code = 'A') AND Active = 1 " before
            ' the Param test is added, and an empty condition becomes just "Active = 1 ".
            If bActiveOnly = True Then
                If sCondition.Trim <> "" Then
                    sCondition = "(" & sCondition & ") AND Active = 1 "
                Else
                    sCondition = sCondition & "Active = 1 "
                End If
            End If

            ' With no condition and no active filter, the filter is only the Param test, so every
            ' row of the list is returned.
            If sCondition IsNot Nothing AndAlso sCondition.Trim <> "" Then
                sCondition = sCondition & " AND Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)
            Else
                sCondition = "Param = " & typConnection.dbcConnector.Str2RowFilter(sParamName)
            End If

            dvwParams.RowFilter = sCondition
            If bIncludeSorting = True Then
                ' The sort orders the view, and ToTable below copies the rows in that order.
                dvwParams.Sort = "Code"
            End If

            ' Count is never negative, so a DataSet is built even with no matching rows. Callers
            ' get Nothing only when an error was caught.
            If dvwParams.Count >= 0 Then
                GetDataset = New DataSet
                GetDataset.Tables.Add(dvwParams.ToTable("Table"))
            End If
            dvwParams = Nothing
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function
    ''' <summary>
    ''' Shorthand for the condition overload with an empty condition.
    ''' </summary>
    Public Shared Function GetDataset(ByVal typConnection As IConnectionVars,
                                      ByVal sParamName As String,
                                      ByVal bActiveOnly As Boolean,
                                      ByVal bIncludeSorting As Boolean,
                                      Optional bForceReloadParam As Boolean = False) As DataSet

        GetDataset = GetDataset(typConnection, sParamName, bActiveOnly, bIncludeSorting, "", bForceReloadParam)

    End Function
    ''' <summary>
    ''' Copies the rows where eSearchField equals objSearchValue into a new DataSet. Returns Nothing
    ''' when nothing matches, the value is DBNull or an error is caught, and a Nothing value fails
    ''' at GetType and is reported.
    ''' </summary>
    Public Shared Function GetDataset(ByVal typConnection As IConnectionVars,
                                     ByVal sParamName As String,
                                     ByVal eSearchField As ReturnTypes,
                                     ByVal objSearchValue As Object,
                                     Optional bForceReloadParam As Boolean = False) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If objSearchValue Is System.DBNull.Value Then Return Nothing
            ' Reset runs only after the DBNull check, so a DBNull search never drops the cached
            ' entry.
            If bForceReloadParam AndAlso typConnection.dbcConnector IsNot Nothing Then Reset(typConnection, sParamName)
            Dim tblParams As DataTable
            Dim dvwParams As DataView
            Dim sCondition As String = ""

            tblParams = GetCachedParameters(typConnection, sParamName).tblParams
            dvwParams = New DataView(tblParams)

            sCondition = eSearchField.ToString & " = "
            Select Case objSearchValue.GetType.Name.ToUpper
                Case "STRING"
                    ' Quoting is done here instead of through the connector by doubling single
                    ' quotes, so O'Neil becomes 'O''Neil'.
                    sCondition = sCondition & "'" & CStr(objSearchValue).Replace("'", "''") & "'"
                Case "INT16", "INT32", "INT64", "DECIMAL", "LONG"
                    sCondition = sCondition & objSearchValue
                Case Else
                    sCondition = sCondition & "'" & CStr(objSearchValue).Replace("'", "''") & "'"
            End Select

            ' Building this filter needs no connector. With the remembered database name,
            ' GetCachedParameters can still serve a cached list when dbcConnector is Nothing.
            sCondition = sCondition & String.Format(" AND Param = '{0}'", sParamName)

            dvwParams.RowFilter = sCondition

            ' Unlike the condition overload, an empty match gives Nothing here, which GetClass
            ' depends on.
            If dvwParams.Count > 0 Then
                ds = New DataSet
                ds.Tables.Add(dvwParams.ToTable("Table"))
            End If

            dvwParams = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Returns the ParamName of a ParamDescHeader row by ID, cached per database and ID for the
    ''' life of the process. IDs of 0 or less return an empty string without a query.
    ''' </summary>
    Public Overloads Shared Function GetParamDescName(ByVal typConnection As IConnectionVars,
                                                 ByVal lParamDescID As Long) As String
        GetParamDescName = ""
        Try

            If lParamDescID > 0 Then
                Dim sCacheKey As String = ""
                ' Use the shared database ID so we query Param even if the Parameters connection is for another DB
                sCacheKey = typConnection.dbcConnector.DatabaseName & ":" & lParamDescID

                ' If the loader throws, GetOrAdd stores nothing and the Catch below returns the
                ' empty string, so the ID is queried again next time. When the query finds zero or
                ' several rows, the loader returns Nothing, and that Nothing is cached and
                ' returned on later calls.
                GetParamDescName = _dicParamDescNames.GetOrAdd(sCacheKey,
                     Function(sKey)
                         ' the following function will be invoked when the sKey key does not exist
                         Return LoadParamDescName(typConnection, lParamDescID)
                     End Function
                    )

                Return GetParamDescName
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
        Return GetParamDescName

    End Function

    ''' <summary>
    ''' Reads the name straight from the database, bypassing the list cache; a name is returned only
    ''' when exactly one row comes back.
    ''' </summary>
    Private Shared Function LoadParamDescName(ByVal typConnection As IConnectionVars,
                                              ByVal lParamDescID As Long) As String

        Try
            ' lParamDescID is a Long, so its text in the SQL can only be an optional sign and
            ' digits.
            Dim sSQL As String = " SELECT ParamName FROM ParamDescHeader WHERE ID = " & lParamDescID.ToString

            Dim dvwRes As DataView
            dvwRes = typConnection.dbcConnector.GetDataView(sSQL)
            ' A failed query throws, so no name is cached for the ID and the next call asks again.
            If dvwRes Is Nothing Then Throw typConnection.dbcConnector.GetErrorException
            If Not dvwRes Is Nothing AndAlso dvwRes.Count = 1 Then
                LoadParamDescName = dvwRes(0).Item("ParamName").ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Same scheme as GetParamDescName, for the Param column of a Param row, with its own cache
    ''' keyed the same way.
    ''' </summary>
    Public Overloads Shared Function GetParamName(ByVal typConnection As IConnectionVars,
                                                 ByVal lParamID As Long) As String
        GetParamName = ""
        Try

            If lParamID > 0 Then
                Dim sCacheKey As String = ""
                ' Use the shared database ID so we query Param even if the Parameters connection is for another DB
                sCacheKey = typConnection.dbcConnector.DatabaseName & ":" & lParamID

                GetParamName = _dicParamNames.GetOrAdd(sCacheKey,
                     Function(sKey)
                         ' the following function will be invoked when the sKey key does not exist
                         Return LoadParamName(typConnection, lParamID)
                     End Function
                    )

                Return GetParamName
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
        Return GetParamName

    End Function

    Private Shared Function LoadParamName(ByVal typConnection As IConnectionVars,
                                          ByVal lParamID As Long) As String

        Try
            ' lParamID is a Long, so its text in the SQL can only be an optional sign and digits.
            Dim sSQL As String = " SELECT Param FROM Param WHERE ID = " & lParamID.ToString

            Dim dvwRes As DataView
            dvwRes = typConnection.dbcConnector.GetDataView(sSQL)
            ' Throwing on a failed query keeps the ID out of the cache, so the next call queries
            ' it again.
            If dvwRes Is Nothing Then Throw typConnection.dbcConnector.GetErrorException
            If Not dvwRes Is Nothing AndAlso dvwRes.Count = 1 Then
                ' Item(0) is the single selected column, Param.
                LoadParamName = dvwRes(0).Item(0).ToString
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Empties the list cache for every database; the two ID-to-name caches are left as they are.
    ''' </summary>
    Public Shared Sub Reset(ByVal typConnection As IConnectionVars)
        'Basically we force to reset the whole thing
        _dicCachedParams.Clear()
    End Sub

    ''' <summary>
    ''' Drops one list's entry for the connector's database so the next lookup reloads it. Returns
    ''' True whether or not the key was present, and False only when an error is caught, for example
    ''' when the connector is Nothing.
    ''' </summary>
    Public Shared Function Reset(ByVal typConnection As IConnectionVars,
                                 ByVal sClearSpecificParam As String) As Boolean
        Reset = False
        Try
            Dim sParamDBName As String = typConnection.dbcConnector.DatabaseName

            ' Use the shared database ID so we query Param even if the Parameters connection is for another DB
            Dim sKey As String = sParamDBName & ":" & sClearSpecificParam
            Dim jnk As cls_CachedParameters = Nothing

            ' jnk only receives the removed entry; a key that is not present is not an error.
            _dicCachedParams.TryRemove(sKey, jnk)

            Reset = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Asks the database directly, not the cache, whether any active row has Param equal to the
    ''' given name. Returns False when none exists or the query fails.
    ''' </summary>
    Public Shared Function IsActiveParam(typConnection As IConnectionVars,
                                         ByVal sParamParam As String) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = " SELECT COUNT(ID) FROM Param WHERE Param.Param = " & typConnection.dbcConnector.Str2SQL(sParamParam)
            sSQL = sSQL & " AND Active = 1 "
            ' Any exception while reading the count, including a result with no usable table or
            ' row, is caught and gives False.
            If typConnection.dbcConnector.GetDataTable(sSQL).Rows(0).Item(0) > 0 Then
                Return True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


End Class
