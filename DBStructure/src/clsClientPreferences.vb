' Reads, writes and caches rows of the ClientPreferences table, each of which ties a field name
' within a group to a default ID, a hide flag and a mandatory flag. The GetSQL_ functions build
' SQL as text, the connection's dbcConnector runs it, and Populate_ClientPreferences turns the
' first row of a result into a cls_ClientPreferences. Lookups of a single preference go through a
' shared concurrent dictionary keyed by database name and field name; LoadCachedPrefs fills it,
' entries are reloaded after an hour, and ResetPref removes them. The two save routines read
' tagged controls from a preferences form, compare them with the form's original values, and queue
' an INSERT or UPDATE for each field that is new or changed. They clear each field's cache entry
' and then run the batch as one transaction. Errors are passed to the connection's handler instead
' of being thrown, so callers get False, a blank object, Nothing or a logging statement back.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

''' <summary>
''' Every member is Shared and the class keeps no instance state, so each call must pass the
''' IConnectionVars it works through.
''' </summary>
Public Class clsClientPreferences
    '***************************************************************************************'
    ' Client Preferences Variables
    '***************************************************************************************'

    Private Class cls_CachedPrefs
        ''' <summary>
        ''' The loaded preference. LoadCachedPrefs fills only DefaultID, Hide and Mandatory; the
        ''' other properties keep their defaults.
        ''' </summary>
        Public typPrefs As cls_ClientPreferences
        ''' <summary>
        ''' Name of the database the entry was read from, taken from the same connector property
        ''' that forms the first half of the cache key.
        ''' </summary>
        Public sDbName As String
        Public sClientPrefName As String
        ''' <summary>
        ''' Set to Date.Now when the entry is loaded. GetCachedPrefs compares it with the 60-minute
        ''' cut-off to decide whether to reload.
        ''' </summary>
        Public LastUpdateCheck As Date
    End Class

    ''' <summary>
    ''' Keyed as "DatabaseName:FieldName", for example "MyDb:SOME_FIELD", so the same field name in
    ''' two databases gets two separate entries. The dictionary is shared by every thread and
    ''' connection in the process, and its GetOrAdd, TryUpdate and TryRemove calls can run
    ''' concurrently.
    ''' </summary>
    Private Shared _dicCachedPrefs As New System.Collections.Concurrent.ConcurrentDictionary(Of String, cls_CachedPrefs)

    ''' <summary>
    ''' Reads only row lRow of the first table, which is the first row by default. The columns ID
    ''' through LastUpdated must exist, and the remaining columns are read only when the query
    ''' supplied them. An index past the last row throws, the Catch reports it, and the partly
    ''' filled object is still returned.
    ''' </summary>
    Friend Shared Function Populate_ClientPreferences(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal lRow As Long = 0) As cls_ClientPreferences
        '***************************************************************************************'
        ' Purpose of Funcion: Populate ClientPreferences
        ' Returns: cls_ClientPreferences
        '***************************************************************************************'

        Dim typClientPreferences As New cls_ClientPreferences
        ' The Finally assigns the result, so the caller gets the new object even when the dataset
        ' is empty or an exception was caught. In those cases its fields keep their defaults.
        Try
            '---------------------------------'

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' DatasetIsEmpty gives a three-way answer. Only the False case reads a row. The
                ' True case leaves the object blank without reporting anything, and the Error case
                ' reports the exception the connector stored.
                Case TrueFalseErrorType.False
                    'Populate from the database
                    With dtsDataset.Tables(0).Rows(lRow)
                        typClientPreferences.ID = .Item("ID")
                        typClientPreferences.GroupNameID = .Item("GroupNameID").ToString
                        typClientPreferences.FieldName = .Item("FieldName").ToString
                        typClientPreferences.DefaultID = .Item("DefaultID").ToString
                        typClientPreferences.Hide = .Item("Hide").ToString
                        typClientPreferences.Mandatory = .Item("Mandatory").ToString
                        ' A null LastUpdated is skipped, so the property keeps its default value
                        ' instead of receiving DBNull.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typClientPreferences.LastUpdated = .Item("LastUpdated")
                        End If
                        ' GetSQL_ClientPreferences never selects DefaultCode or DefaultDesc. This
                        ' check lets the same routine read results from queries that do select
                        ' them and from queries that don't.
                        If dtsDataset.Tables(0).Columns.Contains("DefaultCode") Then
                            typClientPreferences.DefaultCode = .Item("DefaultCode").ToString
                        End If
                        If dtsDataset.Tables(0).Columns.Contains("DefaultDesc") Then
                            typClientPreferences.DefaultDesc = .Item("DefaultDesc").ToString
                        End If
                        ' Description is present only when the query was built with
                        ' bIncludeDescription. That option adds GroupNameCode, GroupNameDesc and
                        ' Notes together with it, so those three are read under the one check.
                        If dtsDataset.Tables(0).Columns.Contains("Description") Then
                            typClientPreferences._Description = .Item("Description").ToString
                            typClientPreferences._GroupNameCode = .Item("GroupNameCode").ToString
                            typClientPreferences._GroupNameDesc = .Item("GroupNameDesc").ToString
                            typClientPreferences._Notes = .Item("Notes").ToString
                        End If
                    End With
                Case TrueFalseErrorType.Error
                    ' The object returned after this report is the blank one created above.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            'Return the ClientPreferences object
            Populate_ClientPreferences = typClientPreferences
        End Try

    End Function

    ''' <summary>
    ''' Calls GetSQL_Update_ClientPreferences with bMatchToID True, so typClientPreferences.ID must
    ''' hold the row's ID; every other column in the row is overwritten. With bWithinTransaction the
    ''' statement goes through ExecTransaction, and its failure is reported here. Otherwise the
    ''' result of clsCommonFunctions.CompleteTransaction is returned unchanged.
    ''' </summary>
    Public Shared Function UpdateClientPreferences(ByVal typClientPreferences As cls_ClientPreferences, ByVal typConnection As IConnectionVars, Optional ByVal bWithinTransaction As Boolean = False) As Boolean
        '***************************************************************************************'
        ' Purpose of Funcion: Update ClientPreferences
        ' Returns: Boolean 
        '***************************************************************************************'

        Dim bSuccess As Boolean = False
        Try
            '---------------------------------'

            'Save to the database
            Dim sSQL As String = ""
            ' If building the SQL fails, the text returned is the EXEC LogCriticalError statement,
            ' and that statement is what gets executed below.
            sSQL = GetSQL_Update_ClientPreferences(typClientPreferences, True, typConnection)

            'If we want this within and external transaction, use a different function to finalise the transaction
            If bWithinTransaction Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bSuccess Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Else
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If


        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' Builds the INSERT and runs it once with ExecSQL. The new row's ID is not read back, so
    ''' typClientPreferences.ID is unchanged after the call. Returns True only when ExecSQL reports
    ''' success; a failure is reported through the handler.
    ''' </summary>
    Public Shared Function InsertClientPreferences(ByVal typClientPreferences As cls_ClientPreferences, ByVal typConnection As IConnectionVars) As Boolean
        '***************************************************************************************'
        ' Purpose of Funcion: Insert ClientPreferences
        ' Returns: Boolean 
        '***************************************************************************************'

        Dim bSuccess As Boolean = False
        Try
            '---------------------------------'

            'Save to the database
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_ClientPreferences(typClientPreferences, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bSuccess = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' Get the SQL to insert the client preferences in the database. 
    ''' </summary>
    Friend Shared Function GetSQL_Insert_ClientPreferences(ByVal typClientPreferences As cls_ClientPreferences, ByVal typConnection As IConnectionVars) As String
        '***************************************************************************************'
        ' Purpose of Funcion: Get the SQL to Insert ClientPreferences
        ' Returns: String
        '***************************************************************************************'

        Dim sSQL As String = ""
        Try
            '---------------------------------'


            With typClientPreferences
                ' ID is not in the column list, so the table supplies it.
                sSQL = " INSERT INTO [ClientPreferences] "

                '---------------------------------------------------------
                sSQL &= " ( "
                sSQL &= "  [GroupNameID] "
                sSQL &= ", [FieldName] "
                sSQL &= ", [DefaultID] "
                sSQL &= ", [Hide] "
                sSQL &= ", [Mandatory] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [DefaultCode] "
                sSQL &= ", [DefaultDesc] "
                sSQL &= " ) "

                '---------------------------------------------------------
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' GroupNameID and DefaultID are written unquoted as numeric literals, while the
                ' text values go through Str2SQL. The values follow the column list in the same
                ' order, so a column added to one list needs a matching entry in the other.
                sSQL &= "  " & .GroupNameID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FieldName)
                sSQL &= ", " & .DefaultID
                ' CInt turns the YesNoType flag into its underlying integer, so the column
                ' receives a number rather than the enum's name.
                sSQL &= ", " & CStr(CInt(.Hide))
                sSQL &= ", " & CStr(CInt(.Mandatory))
                ' LastUpdated is stamped by the database server's clock, not the client's.
                sSQL &= ", GETDATE() "
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DefaultCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DefaultDesc)

                sSQL &= " ) "
            End With

        Catch excError As System.Exception
            ' If building fails, the caller gets a call to LogCriticalError naming this function.
            ' A batch that includes this text therefore logs instead of inserting. Every GetSQL_
            ' function here follows the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            'Return the SQL
            GetSQL_Insert_ClientPreferences = sSQL
        End Try

    End Function

    ''' <summary>
    ''' Update the ClientPreferences
    ''' </summary>
    ''' <param name="typClientPreferences">cls_ClientPreferences</param>
    ''' <param name="typConnection">Database Connector</param>
    ''' <returns>SQL String</returns>
    Friend Shared Function GetSQL_Update_ClientPreferences(ByVal typClientPreferences As cls_ClientPreferences, ByVal bMatchToID As Boolean, typConnection As IConnectionVars) As String
        '***************************************************************************************'
        ' Purpose of Funcion: Get the SQL to Update ClientPreferences
        ' Returns: String
        '***************************************************************************************'


        Dim sSQL As String = ""
        Try
            '---------------------------------'


            With typClientPreferences

                sSQL = " UPDATE [ClientPreferences] "

                'Update each field
                '---------------------------------------------------------
                sSQL &= " SET "

                '---------------------------------------------------------
                sSQL &= "  [GroupNameID] = " & .GroupNameID
                sSQL &= ", [FieldName] = " & typConnection.dbcConnector.Str2SQL(.FieldName)
                sSQL &= ", [DefaultID] = " & .DefaultID
                sSQL &= ", [Hide] = " & CStr(CInt(.Hide))
                sSQL &= ", [Mandatory] = " & CStr(CInt(.Mandatory))
                ' Each update restamps LastUpdated from the server clock, even when the other
                ' values are unchanged.
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [DefaultCode] = " & typConnection.dbcConnector.Str2SQL(.DefaultCode)
                sSQL &= ", [DefaultDesc] = " & typConnection.dbcConnector.Str2SQL(.DefaultDesc)

                '---------------------------------------------------------
                sSQL &= " WHERE "
                ' Matching on group and name updates every row sharing that pair, which can be
                ' more than one. Matching on ID touches at most one row.
                If bMatchToID Then
                    sSQL &= " [ID] "
                    sSQL &= " = "
                    sSQL &= CStr(.ID)
                Else
                    sSQL &= " [GroupNameID] = " & .GroupNameID
                    sSQL &= " AND "
                    sSQL &= " [FieldName] = " & typConnection.dbcConnector.Str2SQL(.FieldName)
                End If

            End With

        Catch excError As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            'Return the SQL
            GetSQL_Update_ClientPreferences = sSQL
        End Try

    End Function
    ''' <summary>
    ''' Update the ClientPreferences that require no translation (Language dependent)
    ''' </summary>
    Friend Shared Function GetSQL_Update_ClientPreferences_NonML(ByVal typClientPreferences As cls_ClientPreferences, ByVal typConnection As IConnectionVars) As String
        '***************************************************************************************'
        ' Purpose of Funcion: Get the SQL to Update ClientPreferences
        ' Returns: String
        '***************************************************************************************'


        Dim sSQL As String = ""
        Try
            '---------------------------------'


            With typClientPreferences

                sSQL = " UPDATE [ClientPreferences] "

                'Update each field
                '---------------------------------------------------------
                sSQL &= " SET "

                '---------------------------------------------------------
                sSQL &= "  [DefaultID] = " & .DefaultID
                sSQL &= ", [Hide] = " & CStr(CInt(.Hide))
                sSQL &= ", [Mandatory] = " & CStr(CInt(.Mandatory))
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [DefaultCode] = " & typConnection.dbcConnector.Str2SQL(.DefaultCode)
                sSQL &= ", [DefaultDesc] = " & typConnection.dbcConnector.Str2SQL(.DefaultDesc)

                '---------------------------------------------------------
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)


            End With

        Catch excError As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            'Return the SQL
            GetSQL_Update_ClientPreferences_NonML = sSQL
        End Try

    End Function


    ''' <summary>
    ''' Removes every preference row in the group, not a single field. The group ID is appended as a
    ''' number. T-SQL accepts DELETE without FROM, as written here.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_ClientPreferences(ByVal lGroupNameID As Long, ByVal typConnection As IConnectionVars) As String
        '***************************************************************************************'
        ' Purpose of Funcion: Get the SQL to Delete ClientPreferences
        ' Returns: String
        '***************************************************************************************'

        Dim sSQL As String = ""
        Try
            '---------------------------------'

            sSQL = " DELETE [ClientPreferences] "

            '---------------------------------------------------------
            sSQL &= " WHERE "
            sSQL &= " [GroupNameID] = " & lGroupNameID

        Catch excError As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            'Return the SQL
            GetSQL_Delete_ClientPreferences = sSQL
        End Try

    End Function

    ''' <summary>
    ''' Builds one of two shapes. In the full form (bHeaderOnly False) the select is wrapped in a
    ''' derived table aliased [ClientPreferences], joined to the Param rows for
    ''' CLIENT_PREFERENCES_FIELDS, filtered to active params, and given FlagField1. In the
    ''' header-only form it is a plain select from the table with no joins and no filter. sCondition
    ''' goes at the very end, so in the full form it filters the derived table's columns. For
    ''' example, " WHERE [GroupNameID] = 5" ends up after ") AS [ClientPreferences]".
    ''' </summary>
    Public Shared Function GetSQL_ClientPreferences(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bIncludeDescription As Boolean = False, Optional bHeaderOnly As Boolean = False) As String
        '***************************************************************************************'
        ' Purpose of Funcion: Get the SQL for ClientPreferences
        ' Returns: String
        '***************************************************************************************'

        Dim sSQL As String = ""
        Try
            '---------------------------------'

            If Not bHeaderOnly Then
                sSQL = " SELECT * FROM ( " & vbCrLf
            End If

            sSQL &= "  SELECT CP.[ID] " & vbCrLf
            sSQL &= "        ,CP.[GroupNameID] " & vbCrLf
            sSQL &= "        ,CP.[FieldName] " & vbCrLf
            sSQL &= "        ,CP.[DefaultID] " & vbCrLf
            sSQL &= "        ,CP.[Hide] " & vbCrLf
            sSQL &= "        ,CP.[Mandatory] " & vbCrLf
            sSQL &= "        ,CP.[LastUpdated] " & vbCrLf

            If bIncludeDescription Then
                ' ISNULL prefers the translated Param_ML text for the current language and falls
                ' back to the base Param text when no translation row joins.
                sSQL &= "        ,ISNULL(PML.Description,P.Description ) AS Description  " & vbCrLf
                sSQL &= "        ,ISNULL(GRPML.Code,GRP.Code) AS GroupNameCode  " & vbCrLf
                sSQL &= "        ,ISNULL(GRPML.Description,GRP.Description) AS GroupNameDesc  " & vbCrLf
                sSQL &= "        ,P.Textfield2 AS Notes  " & vbCrLf
            End If

            If Not bHeaderOnly Then
                ' FlagField1 comes from the Param join, so it is selected only in the full form,
                ' where that join exists.
                sSQL &= ", P.FlagField1 " & vbCrLf
            End If
            sSQL &= "  FROM [ClientPreferences] CP " & vbCrLf
            If Not bHeaderOnly Then
                ' A LEFT JOIN keeps preferences whose FieldName has no matching Param code. Their
                ' P columns come back null.
                sSQL &= "  LEFT JOIN Param P ON P.Param = 'CLIENT_PREFERENCES_FIELDS'  " & vbCrLf
                sSQL &= vbTab & "  AND P.Code = CP.FieldName " & vbCrLf
                If bIncludeDescription Then
                    ' The language ID is read from sysInfo when the SQL is built, so the text
                    ' reflects the language current at that moment.
                    sSQL &= "  LEFT JOIN Param_ML PML ON PML.ParamID = P.ID and PML.LanguageID = " & sysInfo.CurrentLanguageID.ToString & vbCrLf
                    sSQL &= "  LEFT JOIN Param GRP ON GRP.Param = 'CLIENT_PREFERENCES_GROUPNAME'  " & vbCrLf
                    sSQL &= "     AND GRP.ID = CP.GroupNameID" & vbCrLf
                    sSQL &= "  LEFT JOIN Param_ML GRPML ON GRPML.ParamID = GRP.ID and GRPML.LanguageID = " & sysInfo.CurrentLanguageID.ToString & vbCrLf
                End If
            End If

            sSQL &= " " & vbCrLf
            If Not bHeaderOnly Then
                ' ISNULL(P.Active,1) counts a missing Param row as active. The rows dropped are
                ' those whose Param row has Active set to anything other than 1.
                sSQL &= "WHERE ISNULL(P.Active,1) = 1 " & vbCrLf
                sSQL &= " ) AS [ClientPreferences] " & vbCrLf
            End If


            ' Appended verbatim with no space added. The caller's text must supply its own leading
            ' space and keyword, such as " WHERE ..." or " ORDER BY ...".
            sSQL &= sCondition

        Catch excError As System.Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            'Return the SQL
            GetSQL_ClientPreferences = sSQL
        End Try

    End Function

    ''' <summary>
    ''' Passes " WHERE [ID] = n" to the string overload, so the filter applies to the full query. A
    ''' row whose Param entry is inactive is therefore not found, and a blank object comes back,
    ''' just as when the ID does not exist.
    ''' </summary>
    Public Shared Function GetClientPreferences(ByVal lClientPreferencesID As Long, ByVal typConnection As IConnectionVars) As cls_ClientPreferences
        '***************************************************************************************'
        ' Purpose of Funcion: Get ClientPreferences
        ' Returns: cls_ClientPreferences
        '***************************************************************************************'

        Dim typClientPreferences As New cls_ClientPreferences
        Try
            '---------------------------------'

            typClientPreferences = GetClientPreferences(" WHERE [ID] = " & lClientPreferencesID, typConnection)

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            GetClientPreferences = typClientPreferences
        End Try

    End Function

    ''' <summary>
    ''' Uses the full query without descriptions. DefaultCode, DefaultDesc, Description and the
    ''' group texts are never filled, and when several rows match only the first is used.
    ''' </summary>
    Public Shared Function GetClientPreferences(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_ClientPreferences
        '***************************************************************************************'
        ' Purpose of Funcion: Get cls_ClientPreferences
        ' Returns: cls_ClientPreferences
        '***************************************************************************************'


        Dim typClientPreferences As New cls_ClientPreferences
        Try
            '---------------------------------'

            Dim sSQL As String = ""
            sSQL = GetSQL_ClientPreferences(typConnection, sSearchClause, False, False)
            ' The dataset from GetDataSet goes straight into Populate_ClientPreferences, which
            ' deals with empty and failed results itself.
            typClientPreferences = Populate_ClientPreferences(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        Finally
            GetClientPreferences = typClientPreferences
        End Try

    End Function

    ''' <summary>
    ''' Lists one group's preferences. With bHeaderOnly the Param join and active filter are
    ''' skipped, so rows for inactive or unknown fields are included too. When there is no
    ''' connector, Exit Try returns the empty DataView created above.
    ''' </summary>
    Public Shared Function GetClientPreferencesDataview(ByVal typConnection As IConnectionVars, ByVal lGroupNameID As Long, Optional bHeaderOnly As Boolean = False) As DataView
        '***************************************************************************************'
        ' Purpose of Funcion: Get ClientPreferences
        ' Returns: DataViewdvwClientPreferences
        '***************************************************************************************'

        Dim dvwClientPreferences As New DataView
        Try
            '---------------------------------'
            Dim dbcConnector As IDatabaseInterface = typConnection.dbcConnector
            Dim typHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            If dbcConnector Is Nothing Then Exit Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ClientPreferences(typConnection, " WHERE [GroupNameID] = " & lGroupNameID, False, bHeaderOnly)
            dvwClientPreferences = dbcConnector.GetDataView(sSQL)
            ' The value is returned as received after the report, so a failed query can give the
            ' caller Nothing.
            If dvwClientPreferences Is Nothing OrElse dvwClientPreferences.Table Is Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return dvwClientPreferences
    End Function

    ''' <summary>
    ''' Reads one preference by FieldName for the cache and stamps it with the current time. On an
    ''' empty result it still returns an entry, holding a blank cls_ClientPreferences. If an
    ''' exception is caught it returns Nothing, and GetCachedPrefs treats Nothing as needing a
    ''' reload on the next call.
    ''' </summary>
    Private Shared Function LoadCachedPrefs(ByVal typConnection As IConnectionVars, ByVal sClientPrefName As String) As cls_CachedPrefs
        Try

            Dim sSQL As String = ""
            Dim dtsPrefs As DataSet
            Dim typClientPreferences As New cls_ClientPreferences

            sSQL = "SELECT DefaultID, Hide, Mandatory "
            sSQL &= " FROM ClientPreferences "
            ' The filter is on FieldName only, with no group. If the same name exists in several
            ' groups, the entry takes its values from the first row returned.
            sSQL &= " WHERE FieldName = " & typConnection.dbcConnector.Str2SQL(sClientPrefName)
            dtsPrefs = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPrefs)
                Case TrueFalseErrorType.False
                    typClientPreferences.DefaultID = dtsPrefs.Tables(0).Rows(0).Item("DefaultID")
                    typClientPreferences.Hide = dtsPrefs.Tables(0).Rows(0).Item("Hide")
                    typClientPreferences.Mandatory = dtsPrefs.Tables(0).Rows(0).Item("Mandatory")
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            ' The database name comes from casting the connector to DBConnector.SQLServer, so the
            ' connector passed in must be of that type.
            Return New cls_CachedPrefs With {.sDbName = CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName,
                                             .sClientPrefName = sClientPrefName,
                                             .LastUpdateCheck = Date.Now,
                                             .typPrefs = typClientPreferences
                                             }

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the cached entry for this database and field. On first use it loads the entry, and
    ''' it reloads an entry that is stale or Nothing. Callers read .typPrefs from the result, so a
    ''' Nothing result makes their member access throw.
    ''' </summary>
    Private Shared Function GetCachedPrefs(ByVal typConnection As IConnectionVars, ByVal sClientPrefName As String) As cls_CachedPrefs
        Try
            Dim sDbName As String = CType(typConnection.dbcConnector, DBConnector.SQLServer).DatabaseName
            Dim sKey As String = ""
            sKey = sDbName & ":" & sClientPrefName

            ' Under concurrent first calls, ConcurrentDictionary may run the load factory more
            ' than once, but only one result is stored and every caller gets that stored value.
            Dim typCachedPref As cls_CachedPrefs = _dicCachedPrefs.GetOrAdd(sKey, Function(sAddKey) LoadCachedPrefs(typConnection, sClientPrefName))
            ' The entry is stale once its load time is more than 60 minutes old. Example: loaded
            ' at 09:00, checked at 10:01, cut-off 09:01, so it reloads. Checked at 09:59, cut-off
            ' 08:59, so the cached value is kept.
            ' An entry left as Nothing by a failed load is reloaded at once.
            If typCachedPref Is Nothing OrElse (typCachedPref.LastUpdateCheck < Now.AddMinutes(-60) AndAlso typConnection.dbcConnector IsNot Nothing) Then
                ' A stale entry is reloaded only when the connection has a connector. An entry
                ' that is Nothing is reloaded regardless.
                Dim tmp As cls_CachedPrefs = LoadCachedPrefs(typConnection, sClientPrefName)
                ' TryUpdate replaces the entry only if the dictionary still holds the value this
                ' call read. If another thread has already refreshed it, or ResetPref removed it,
                ' nothing is stored, but this call still returns its own fresh load.
                _dicCachedPrefs.TryUpdate(sKey, tmp, typCachedPref)
                Return tmp
            Else
                Return typCachedPref
            End If

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Drops the cache entry so the next lookup reloads from the database. The key is built the
    ''' same way as in GetCachedPrefs, from the connector's DatabaseName and the field name. The
    ''' result of TryRemove is ignored, so True is returned whether or not an entry existed.
    ''' </summary>
    Public Shared Function ResetPref(ByVal typConnection As IConnectionVars, ByVal sClientPrefName As String) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sDbName As String = typConnection.dbcConnector.DatabaseName
            Dim sKey As String = ""
            sKey = sDbName & ":" & sClientPrefName

            Dim typPref As cls_CachedPrefs = Nothing
            _dicCachedPrefs.TryRemove(sKey, typPref)

            bSuccess = True

        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' When the cache lookup gives Nothing, .typPrefs throws, the handler reports it, and 0 is
    ''' returned. A blank entry also yields the property's default.
    ''' </summary>
    Public Shared Function GetClientPrefDefaultID(ByVal sClientPrefName As String, ByVal typConnection As IConnectionVars) As Long
        Try
            Return GetCachedPrefs(typConnection, sClientPrefName).typPrefs.DefaultID
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' True only when the cached Hide equals YesNoType.Yes; any other value, or a caught error,
    ''' gives False.
    ''' </summary>
    Public Shared Function GetClientPrefHide(ByVal sClientPrefName As String, ByVal typConnection As IConnectionVars) As Boolean
        Try
            Return GetCachedPrefs(typConnection, sClientPrefName).typPrefs.Hide = YesNoType.Yes
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Maps the cached DefaultID to Yes or No. It is compared with the Yes ID from clsYesNoVar.Yes,
    ''' and 0 is treated as no stored choice. For example, if that call returns 12, a DefaultID of
    ''' 12 gives Yes, 0 gives ynDefaultYesNo, and 13 or -1 gives No. A caught error also returns
    ''' ynDefaultYesNo.
    ''' </summary>
    Public Shared Function GetClientPrefYesNo(ByVal sClientPrefName As String, ByVal typConnection As IConnectionVars, Optional ByVal ynDefaultYesNo As YesNoType = YesNoType.No) As YesNoType
        Try
            Dim lStatusID As Long = GetCachedPrefs(typConnection, sClientPrefName).typPrefs.DefaultID
            If lStatusID = clsYesNoVar.Yes(typConnection) Then
                Return YesNoType.Yes
            ElseIf lStatusID = 0 Then
                Return ynDefaultYesNo
            Else
                Return YesNoType.No
            End If
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return ynDefaultYesNo
    End Function

    ''' <summary>
    ''' Keeps one object per field name in the hashtable. The first control seen for a name creates
    ''' it with the group and name. The DEFAULT, HIDE and MANDATORY controls for that field then all
    ''' write into the same object. A Hashtable returns Nothing for a missing key, which is the test
    ''' used here. A later call with a different group does not change an existing object.
    ''' </summary>
    Private Shared Sub CreateClientPreferenceObject(ByRef hstClientPreferences As Hashtable, ByVal sObjectName As String, ByVal lGroupNameID As Long, ByVal typConnection As IConnectionVars)
        Try
            If IsNothing(hstClientPreferences.Item(sObjectName)) Then
                Dim typClientPreferences As New cls_ClientPreferences
                typClientPreferences.GroupNameID = lGroupNameID
                typClientPreferences.FieldName = sObjectName
                hstClientPreferences.Item(sObjectName) = typClientPreferences
            End If
        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Collects values from every tagged control on the form's panel and compares each field with
    ''' the form's originals. It queues an INSERT for fields not found there and an UPDATE (matched
    ''' on group and name) for fields whose flags or default ID changed. All statements then run
    ''' through CompleteTransaction. Every field takes its group from frmForm.GroupNameID. Returns
    ''' False when nothing changed or an error was caught.
    ''' </summary>
    Friend Shared Function SaveClientPreferences(ByVal frmForm As frmClientPreferences, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim hstClientPreferences As New Hashtable
            Dim typClientPref As New cls_ClientPreferences
            Dim sTag As String = ""

            ' The values the form loaded before editing, which decide between insert, update or no
            ' statement.
            Dim lstOriginals As List(Of cls_ClientPreferences) = frmForm.glCurrentValues
            'Save Client Prefs

            'Loop for each ctl variable type - one per object - DEFAULT, HIDE & MANDATORY
            For Each objControl As Control In frmForm.pnlControls.Controls
                'Check the object has been tagged to make sure it is required
                If Not objControl.Tag Is Nothing AndAlso objControl.Tag.ToString <> "" Then
                    ' Prefix tests are case-insensitive. The field name starts one character after
                    ' the prefix, so a tag such as HIDE_Country gives Country. The three prefixes
                    ' are different words, so a tag matches at most one branch.
                    If Microsoft.VisualBasic.Left(CStr(objControl.Tag), 7).ToUpper = "DEFAULT" Then
                        'Get the FieldName
                        sTag = Mid(CStr(objControl.Tag), 9)
                        ' The name becomes a Hashtable key, and a Hashtable rejects Nothing as a
                        ' key, so Nothing is turned into an empty string.
                        If sTag Is Nothing Then sTag = ""
                        CreateClientPreferenceObject(hstClientPreferences, sTag, frmForm.GroupNameID, typConnection)

                        'Set the ID
                        Dim tbx As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced = CType(objControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)
                        ' A lookup-backed textbox (ParamName or MenuName set) provides the ID,
                        ' code and description. A plain textbox provides only DefaultID, from
                        ' gcmlFunction.GetValue on its text with -1 as the second argument, and
                        ' its code and description stay unset.
                        If tbx.ParamName <> "" Or tbx.MenuName <> "" Then
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultID = tbx.ID
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultCode = tbx.Code
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultDesc = tbx.Description
                        Else
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultID = gcmlFunction.GetValue(tbx.Text, -1)
                        End If
                        tbx = Nothing
                    ElseIf Microsoft.VisualBasic.Left(CStr(objControl.Tag), 4).ToUpper = "HIDE" Then
                        'Get the FieldName
                        sTag = Mid(CStr(objControl.Tag), 6)
                        If sTag Is Nothing Then sTag = ""
                        CreateClientPreferenceObject(hstClientPreferences, sTag, frmForm.GroupNameID, typConnection)
                        'Set the Hide variable
                        If CType(objControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked = True Then
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Hide = YesNoType.Yes
                        Else
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Hide = YesNoType.No
                        End If
                    ElseIf Microsoft.VisualBasic.Left(CStr(objControl.Tag), 9).ToUpper = "MANDATORY" Then
                        'Get the FieldName
                        sTag = Mid(CStr(objControl.Tag), 11)
                        If sTag Is Nothing Then sTag = ""
                        CreateClientPreferenceObject(hstClientPreferences, sTag, frmForm.GroupNameID, typConnection)
                        'Set the Mandatory variable
                        If CType(objControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked = True Then
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Mandatory = YesNoType.Yes
                        Else
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Mandatory = YesNoType.No
                        End If
                    End If
                End If
            Next

            Dim sSQL As String = ""
            ' Hashtable enumeration order is not defined, so the statements may appear in any
            ' order within the batch.
            For Each objEntry In hstClientPreferences
                Dim typCP As cls_ClientPreferences = objEntry.Value

                Dim bInsert As Boolean = False
                Dim bUpdate As Boolean = False
                ' With no originals at all, every collected field is inserted.
                If lstOriginals Is Nothing OrElse lstOriginals.Count = 0 Then
                    bInsert = True
                Else
                    ' Originals match on group and on field name ignoring case. Only Hide,
                    ' Mandatory and DefaultID are compared. For example, an original with Hide No
                    ' and DefaultID 5 that is now Hide Yes gets an update. A field whose only
                    ' change is DefaultCode or DefaultDesc gets no statement.
                    Dim lstFound As List(Of cls_ClientPreferences) = lstOriginals.Where(Function(x) x.GroupNameID = typCP.GroupNameID And x.FieldName.ToUpper = typCP.FieldName.ToUpper).ToList
                    If lstFound IsNot Nothing AndAlso lstFound.Count > 0 Then
                        For Each itmOriginal As cls_ClientPreferences In lstFound
                            If itmOriginal.Hide <> typCP.Hide Then
                                bUpdate = True
                            End If
                            If itmOriginal.Mandatory <> typCP.Mandatory Then
                                bUpdate = True
                            End If
                            If itmOriginal.DefaultID <> typCP.DefaultID Then
                                bUpdate = True
                            End If
                        Next
                    Else
                        bInsert = True
                    End If
                End If

                ' Updates call GetSQL_Update_ClientPreferences with bMatchToID False because the
                ' collected objects have no ID, so rows are found by group and field name.
                If bInsert Then
                    sSQL &= clsClientPreferences.GetSQL_Insert_ClientPreferences(typCP, typConnection) & vbNewLine
                ElseIf bUpdate Then
                    sSQL &= clsClientPreferences.GetSQL_Update_ClientPreferences(typCP, False, typConnection) & vbNewLine
                End If

                'Clear the cache for this pref
                ResetPref(typConnection, typCP.FieldName)

            Next

            ' The cache entry of every collected field is cleared whether or not it changed. When
            ' nothing changed, no SQL runs and bSuccess stays False.
            If sSQL <> "" Then
                'Update the settings
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If


        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' Works like SaveClientPreferences, except each field's group comes from its
    ''' CLIENT_PREFERENCES_FIELDS Param row (NumField1 looked up by code) rather than from the form.
    ''' Because of that, fields from different groups can be saved together. Returns False when
    ''' nothing changed or an error was caught.
    ''' </summary>
    Friend Shared Function SaveUserEditableClientPreferences(ByVal frmForm As frmClientPreferencesUser, ByVal typConnection As IConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim hstClientPreferences As New Hashtable
            Dim typClientPref As New cls_ClientPreferences
            Dim sTag As String = ""

            Dim lstOriginals As List(Of cls_ClientPreferences) = frmForm.glCurrentValues
            'Save Client Prefs

            Dim lGroupNameID As Long = 0
            'Loop for each ctl variable type - one per object - DEFAULT, HIDE & MANDATORY
            For Each objControl As Control In frmForm.pnlControls.Controls
                'Check the object has been tagged to make sure it is required
                lGroupNameID = 0
                If Not objControl.Tag Is Nothing AndAlso objControl.Tag.ToString <> "" Then
                    If Microsoft.VisualBasic.Left(CStr(objControl.Tag), 7).ToUpper = "DEFAULT" Then
                        'Get the FieldName
                        sTag = Mid(CStr(objControl.Tag), 9)
                        If sTag Is Nothing Then sTag = ""
                        ' The group ID comes from NumField1 of the Param row whose code equals the
                        ' field name, converted with CLng.
                        lGroupNameID = CLng(clsParamVar.GetNumericValue(typConnection, "CLIENT_PREFERENCES_FIELDS", ReturnTypes.Code, sTag, ReturnTypes.NumField1, False, False))
                        CreateClientPreferenceObject(hstClientPreferences, sTag, lGroupNameID, typConnection)

                        'Set the ID
                        Dim tbx As LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced = CType(objControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Textbox_Advanced)
                        If tbx.ParamName <> "" Or tbx.MenuName <> "" Then
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultID = tbx.ID
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultCode = tbx.Code
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultDesc = tbx.Description
                        Else
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).DefaultID = gcmlFunction.GetValue(tbx.Text, -1)
                        End If
                        tbx = Nothing
                    ElseIf Microsoft.VisualBasic.Left(CStr(objControl.Tag), 4).ToUpper = "HIDE" Then
                        'Get the FieldName
                        sTag = Mid(CStr(objControl.Tag), 6)
                        If sTag Is Nothing Then sTag = ""
                        ' lGroupNameID is reset to 0 for each control at the top of the loop, so
                        ' this test passes every time and each HIDE control does its own lookup.
                        If lGroupNameID = 0 Then lGroupNameID = CLng(clsParamVar.GetNumericValue(typConnection, "CLIENT_PREFERENCES_FIELDS", ReturnTypes.Code, sTag, ReturnTypes.NumField1, False, False))
                        CreateClientPreferenceObject(hstClientPreferences, sTag, lGroupNameID, typConnection)
                        'Set the Hide variable
                        If CType(objControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked = True Then
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Hide = YesNoType.Yes
                        Else
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Hide = YesNoType.No
                        End If
                    ElseIf Microsoft.VisualBasic.Left(CStr(objControl.Tag), 9).ToUpper = "MANDATORY" Then
                        'Get the FieldName
                        sTag = Mid(CStr(objControl.Tag), 11)
                        If sTag Is Nothing Then sTag = ""
                        ' As with HIDE, the reset at the top of the loop means each MANDATORY
                        ' control repeats the Param lookup.
                        If lGroupNameID = 0 Then lGroupNameID = CLng(clsParamVar.GetNumericValue(typConnection, "CLIENT_PREFERENCES_FIELDS", ReturnTypes.Code, sTag, ReturnTypes.NumField1, False, False))
                        CreateClientPreferenceObject(hstClientPreferences, sTag, lGroupNameID, typConnection)
                        'Set the Mandatory variable
                        If CType(objControl, LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox).Checked = True Then
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Mandatory = YesNoType.Yes
                        Else
                            CType(hstClientPreferences.Item(sTag), cls_ClientPreferences).Mandatory = YesNoType.No
                        End If
                    End If
                End If
            Next

            Dim sSQL As String = ""
            For Each objEntry In hstClientPreferences
                Dim typCP As cls_ClientPreferences = objEntry.Value

                Dim bInsert As Boolean = False
                Dim bUpdate As Boolean = False
                If lstOriginals Is Nothing OrElse lstOriginals.Count = 0 Then
                    bInsert = True
                Else
                    ' Same comparison rules as in SaveClientPreferences. Here the group comes from
                    ' the Param lookup, so an original stored under a different group does not
                    ' match and the field is inserted as new.
                    Dim lstFound As List(Of cls_ClientPreferences) = lstOriginals.Where(Function(x) x.GroupNameID = typCP.GroupNameID And x.FieldName.ToUpper = typCP.FieldName.ToUpper).ToList
                    If lstFound IsNot Nothing AndAlso lstFound.Count > 0 Then
                        For Each itmOriginal As cls_ClientPreferences In lstFound
                            If itmOriginal.Hide <> typCP.Hide Then
                                bUpdate = True
                            End If
                            If itmOriginal.Mandatory <> typCP.Mandatory Then
                                bUpdate = True
                            End If
                            If itmOriginal.DefaultID <> typCP.DefaultID Then
                                bUpdate = True
                            End If

                        Next
                    Else
                        bInsert = True
                    End If
                End If

                If bInsert Then
                    sSQL &= clsClientPreferences.GetSQL_Insert_ClientPreferences(typCP, typConnection) & vbNewLine
                ElseIf bUpdate Then
                    sSQL &= clsClientPreferences.GetSQL_Update_ClientPreferences(typCP, False, typConnection) & vbNewLine
                End If

                'Clear the cache for this pref
                ResetPref(typConnection, typCP.FieldName)
            Next

            ' Nothing runs when no field was new or changed, and the function then returns False
            ' even though no error occurred.
            If sSQL <> "" Then
                'Update the settings
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If


        Catch excError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function


End Class
