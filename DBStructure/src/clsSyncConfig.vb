' Loads, saves, links and validates rows of the SyncConfig table. Each row names a class whose
' attributes describe how a table is synchronised, and this class also holds the post-process
' routines that sync jobs run by name. Reading flows from GetSQL_SyncConfigExtra through
' GetSyncConfigData to GetSyncConfigObject, which maps a row, and then to GetSyncConfigSingle,
' which creates the named class by reflection and gathers its Table and Field attributes.
' GetSyncConfigs runs AddDependants before ValidateSyncConfig, because validation follows the
' dependant links. Saving builds SQL text and runs it through the connection's connector, and
' CheckIsSyncByID decides whether inserts carry explicit IDs. ExecuteSyncConfigProcess invokes
' configured methods with the (connection, parameter, results) signature that the public
' PostProcess functions share, and most failures go to the connection's error handler instead of
' being thrown.
Imports System.Reflection
Imports System.Runtime.Remoting
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports System.Text.RegularExpressions
Imports System.Text

Public Class clsSyncConfig

    ' Variables to help print everything
    Private Shared _syncConfigClassCollection As New Dictionary(Of String, cls_SyncConfig) ' Collection to store the structure
    ''' <summary>
    ''' Shared state used only by PrintTree. _treeString accumulates the rendered tree text, and
    ''' _syncConfigClassCollection records each "Parent:Child" pair already drawn. Both are Shared,
    ''' so they live for the whole process and keep growing across PrintTree calls.
    ''' </summary>
    Private Shared _treeString As String = String.Empty

    ''' <summary>
    ''' Update the sync config records
    ''' </summary>
    ''' <param name="tblSyncConfigs"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSyncConfigs(tblSyncConfigs As DataTable, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Saves only the rows of the edited table whose RowState is not Unchanged: each one
        ' becomes a cls_SyncConfig, then is inserted or updated. The loop stops at the first save
        ' that fails and returns False, and rows saved before it stay saved because no transaction
        ' spans the loop. With no changed rows the result stays False. Example: rows in the states
        ' Unchanged, Modified, Added give one UPDATE and then one INSERT, and the return value is
        ' the INSERT's result.
        Dim blnResults As Boolean = False
        Try
            With tblSyncConfigs
                For Each typDataRow As DataRow In .Rows
                    If typDataRow.RowState <> DataRowState.Unchanged Then
                        Dim typSyncConfig As New cls_SyncConfig
                        ' A modified row is first reloaded from the database so that values not
                        ' copied from the grid below (last sync GUIDs and IDs, status, direction
                        ' text) keep their stored contents. The grid's editable columns then
                        ' overwrite the reloaded object. An added row starts from a blank object
                        ' instead.
                        If typDataRow.RowState = DataRowState.Modified Then
                            ' Reuses the GUID-filtered SELECT with an empty filter, whose WHERE
                            ' clause then matches every row that has a GUID, and narrows it by
                            ' appending "AND SyncConfig.[ID] = n". Val turns the ID cell's text
                            ' into a number, so a blank or non-numeric ID becomes 0.
                            Dim dtsStored As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_SyncConfigExtra(typConnection, "") & " AND SyncConfig.[ID] = " & Val(typDataRow.Item("ID").ToString))
                            ' FalseValue from DatasetIsEmpty means rows came back. On an empty
                            ' result or an error the blank object is kept, and the save works from
                            ' grid values alone.
                            If typConnection.dbcConnector.DatasetIsEmpty(dtsStored) = TrueFalseErrorType.FalseValue Then
                                typSyncConfig = GetSyncConfigObject(typConnection, dtsStored.Tables(0).Rows(0))
                            End If
                        End If
                        With typDataRow
                            typSyncConfig.ID = .Item("ID")
                            typSyncConfig.FullClassName = .Item("ClassName").ToString
                            ' A NULL direction becomes 0, which ValidateSyncConfig later reports
                            ' as "Sync Direction is set to zero".
                            If IsDBNull(.Item("SyncDirectionParamID")) Then
                                typSyncConfig.SyncDirectionParamID = 0
                            Else
                                typSyncConfig.SyncDirectionParamID = .Item("SyncDirectionParamID").ToString
                            End If
                            ' Comparing a DateTimeOffset with Nothing tests for its default value,
                            ' that is, a date that was never loaded. Each unset sync date gets the
                            ' same fixed value built here, with a +10 hour offset, so the INSERT
                            ' and UPDATE builders always have a real date to format.
                            If typSyncConfig.SyncRequestDateTime = Nothing Then
                                typSyncConfig.SyncRequestDateTime = New DateTimeOffset(2000, 1, 1, 0, 0, 0, New TimeSpan(10, 0, 0))
                            End If
                            If typSyncConfig.LastGetSyncDateTime = Nothing Then
                                typSyncConfig.LastGetSyncDateTime = New DateTimeOffset(2000, 1, 1, 0, 0, 0, New TimeSpan(10, 0, 0))
                            End If
                            If typSyncConfig.LastPostSyncDateTime = Nothing Then
                                typSyncConfig.LastPostSyncDateTime = New DateTimeOffset(2000, 1, 1, 0, 0, 0, New TimeSpan(10, 0, 0))
                            End If
                            ' WarehouseID and Active are copied without a DBNull check. A NULL in
                            ' either throws, is reported by the catch below, and ends the loop.
                            typSyncConfig.WarehouseId = .Item("WarehouseID")
                            typSyncConfig.Active = .Item("Active")
                            ' NULL interval and chunk sizes become 0. An interval of 0 is later
                            ' reported by ValidateSyncConfig as an error.
                            typSyncConfig.SyncInterval = If(.Item("SyncInterval") Is DBNull.Value, 0, .Item("SyncInterval"))
                            typSyncConfig.ChunkSizeGET = If(.Item("ChunkSizeGET") Is DBNull.Value, 0, .Item("ChunkSizeGET"))
                            typSyncConfig.ChunkSizePOST = If(.Item("ChunkSizePOST") Is DBNull.Value, 0, .Item("ChunkSizePOST"))
                            ' Guid.Parse throws on blank or malformed text, and that exception
                            ' ends the whole save through the catch.
                            typSyncConfig.GUID = Guid.Parse(.Item("GUID").ToString)
                            ' Only the INSERT uses this value; the UPDATE builder writes
                            ' SYSDATETIMEOFFSET() to LastUpdated instead.
                            typSyncConfig.LastUpdated = DateTimeOffset.Now
                        End With
                        ' Save record
                        If typSyncConfig.ID = 0 Or typDataRow.RowState = DataRowState.Added Then
                            ' A record is inserted when its ID is 0 or its row was added;
                            ' otherwise it is updated by ID. Writing the resulting ID back into
                            ' the row leaves the table holding the ID the database assigned. In
                            ' sync-by-ID mode InsertSyncConfig keeps the given ID, so the row
                            ' keeps its own value.
                            blnResults = clsSyncConfig.InsertSyncConfig(typSyncConfig, typConnection)
                            typDataRow.Item("ID") = typSyncConfig.ID
                        Else
                            blnResults = clsSyncConfig.UpdateSyncConfig(typSyncConfig, typConnection)
                        End If
                        ' The first failed save ends the method at once, and later changed rows
                        ' are not attempted.
                        If blnResults = False Then
                            Return blnResults
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            ' After an exception the return value is whatever the last save left. It can therefore
            ' be True if a save before the failing row succeeded.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResults
    End Function
    ''' <summary>
    ''' Get a list of sync config records
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="sSyncConfigGUID">filter the records</param>
    ''' <returns>List(Of cls_SyncConfig)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSyncConfig(typConnection As LANTAVIA.Interfaces.IConnectionVars, sSyncConfigGUID As String) As cls_SyncConfig
        ' Returns the first config that matches the GUID text after sorting by class name, fully
        ' built with its dependants and validation errors. When nothing matches, or loading fails,
        ' a new blank cls_SyncConfig is returned rather than Nothing. Callers must therefore test
        ' its fields, for example ID = 0, to detect "not found".
        Dim lstSyncConfigs As New List(Of cls_SyncConfig)
        Dim typSyncConfigs As New cls_SyncConfig
        Try
            ' With a GUID, the list holds only rows with that GUID. AddDependants and
            ' ValidateSyncConfig then see only those configs plus any dependants fetched from the
            ' database. Class-level dependants are then absent from the list and are reported
            ' unless sync-by-ID mode suppresses those messages. An empty string loads every
            ' config, and this overload keeps only the alphabetically first.
            lstSyncConfigs = GetSyncConfigs(typConnection, sSyncConfigGUID)
            If lstSyncConfigs.Count > 0 Then
                typSyncConfigs = lstSyncConfigs(0)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSyncConfigs
    End Function
    ''' <summary>
    ''' function to get the sync configs for a warehouse
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="lstGUID">GUID's to filter for</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSyncConfigForWarehouse(typConnection As LANTAVIA.Interfaces.IConnectionVars, lstGUID As List(Of Guid)) As DataSet
        ' Returns raw rows, not built objects, for configs belonging to the warehouses whose GUIDs
        ' are given. The query comes from the private overload of GetSQL_SyncConfigExtra, which is
        ' chosen by the List(Of Guid) argument. GUIDs unknown locally are dropped, and if none are
        ' known the query matches nothing. On error the returned DataSet may have no tables.
        Dim dtsSyncConfig As New DataSet
        Try
            Dim lstSyncFilter As New List(Of cls_Sync.SyncFilter)
            For Each Gd As Guid In lstGUID
                Dim typFilter As New cls_Sync.SyncFilter("WarehouseId", Gd.ToString)
                lstSyncFilter.Add(typFilter)
            Next
            Dim sSQL As String = GetSQL_SyncConfigExtra(typConnection, lstGUID)
            dtsSyncConfig = typConnection.dbcConnector.GetDataSet(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsSyncConfig
    End Function

    ''' <summary>
    ''' Insert sync configs
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="syncConfigs">configs to insert</param>
    ''' <param name="warehouses">warehouses the configs go to</param>
    ''' <param name="bSyncByID">sync by GUID or ID</param>
    ''' <remarks></remarks>
    Public Shared Sub InsertSyncConfigs(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfigs As DataSet, warehouses As DataSet, Optional bSyncByID As Boolean = False)
        ' Copies config rows onto other warehouses, and empty input sets end it silently. For each
        ' warehouse row, its ID selects the config rows whose WarehouseId equals it, and its GUID
        ' is resolved to the local warehouse. Each selected config is then inserted under the
        ' local warehouse ID. Example: a warehouse row with ID 7 whose GUID belongs to local
        ' warehouse 3 inserts every config row with WarehouseId 7 as a config for warehouse 3.
        ' This Sub has no Try, so exceptions reach the caller.
        If syncConfigs.Tables.Count = 0 OrElse syncConfigs.Tables(0).Rows.Count = 0 Then Exit Sub
        If warehouses.Tables.Count = 0 OrElse warehouses.Tables(0).Rows.Count = 0 Then Exit Sub
        Dim tblSyncConfigTable As DataTable = syncConfigs.Tables(0)
        Dim tblWarehouseTable As DataTable = warehouses.Tables(0)
        ' One DataView is reused, and its RowFilter is replaced for each warehouse. ID 7, for
        ' instance, gives "WarehouseId = 7".
        Dim dvConfigs As New DataView(tblSyncConfigTable)
        For Each drWarehouse As DataRow In tblWarehouseTable.Rows
            Dim lToWarehouseID As Long = drWarehouse.Item("ID")
            ' The GUID cell is parsed directly, so a NULL or malformed GUID throws out of this
            ' Sub.
            Dim gWarehouseGUID As Guid = Guid.Parse(drWarehouse.Item("GUID"))
            Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse.GetWarehouseForGUID(typConnection, gWarehouseGUID)
            ' Warehouses with no local match are skipped without being reported.
            If typWarehouse IsNot Nothing Then
                Dim lWarehouseID As Long = typWarehouse.ID
                dvConfigs.RowFilter = "WarehouseId = " & lToWarehouseID
                For Each drConfig As DataRowView In dvConfigs
                    Dim typSyncConfig As cls_SyncConfig = GetSyncConfigObject(typConnection, drConfig.Row)
                    typSyncConfig.WarehouseId = lWarehouseID
                    ' InsertSyncConfig's result is not checked. The generated SQL skips any config
                    ' whose GUID already exists (or whose ID exists, in sync-by-ID mode), so
                    ' repeating the call does not duplicate records.
                    InsertSyncConfig(typSyncConfig, typConnection)
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' get the sync configs
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="sSyncConfigGUID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSyncConfigs(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional sSyncConfigGUID As String = "") As List(Of cls_SyncConfig)
        ' Builds the complete list in order. Rows are fetched, and each becomes a full config
        ' through GetSyncConfigSingle; rows whose class cannot be created come back as Nothing and
        ' are left out. Dependants are then linked, validation errors are attached, and the list
        ' is sorted. Linking must come before validation, because the circular-reference check
        ' follows SyncConfigDependantClasses. On exception the function returns Nothing, since the
        ' catch has no Return.
        Try
            Dim lstSyncConfigs As New List(Of cls_SyncConfig)
            ' Tables(0) throws when the query failed and the DataSet has no tables, and the catch
            ' then makes the result Nothing.
            Dim tblSyncConfigTable As DataTable = GetSyncConfigData(typConnection, sSyncConfigGUID).Tables(0)
            For Each drDataRow As DataRow In tblSyncConfigTable.Rows
                Dim typFullSyncConfig As New cls_SyncConfig
                typFullSyncConfig = GetSyncConfigSingle(typConnection, drDataRow)
                If typFullSyncConfig IsNot Nothing Then lstSyncConfigs.Add(typFullSyncConfig)
            Next
            ' add dependants
            AddDependants(typConnection, lstSyncConfigs)
            ' add sync validation
            ValidateSyncConfig(typConnection, lstSyncConfigs)
            ' Sorting happens last, so validation sees the configs in query order while callers
            ' get them ordered by FullClassName.
            lstSyncConfigs = lstSyncConfigs.OrderBy(Function(o) o.FullClassName).ToList()

            Return lstSyncConfigs
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Turns one row into a fully described config in five steps. It maps the row, creates an
    ''' instance of the configured class by reflection, attaches the helper chosen by
    ''' SyncConfigType, reads the Table attribute and the Field attributes on public properties and
    ''' fields, and finally loads the config's processes. Returns Nothing if the class cannot be
    ''' created or any step throws, and GetSyncConfigs then drops the config.
    ''' </summary>
    Public Shared Function GetSyncConfigSingle(typConnection As LANTAVIA.Interfaces.IConnectionVars, rowSyncConfig As DataRow) As cls_SyncConfig
        Try
            Dim typSyncConfig As cls_SyncConfig = GetSyncConfigObject(typConnection, rowSyncConfig)
            ' GetClassObject returns Nothing unless the class is found in an assembly already
            ' loaded into the AppDomain.
            Dim objObjectHandler As ObjectHandle = GetClassObject(typSyncConfig, typConnection)
            If objObjectHandler IsNot Nothing Then
                ' The instance and its runtime type are kept so that later code can reflect over
                ' the class without creating it again.
                typSyncConfig.SyncConfigObject = objObjectHandler.Unwrap
                typSyncConfig.SyncConfigObjectType = objObjectHandler.Unwrap.GetType
            Else
                ' The failure is reported, and returning Nothing removes only this config; the
                ' other rows still load.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "Unable to retrieve class object for " & typSyncConfig.FullClassName, MsgBoxStyle.Critical)
                Return Nothing
            End If
            typSyncConfig = GetSyncConfigInstance(typConnection, typSyncConfig)
            ' Setup Class reflection
            Dim typClass As Type = typSyncConfig.SyncConfigObject.GetType

            ' Get all attributes on the class
            Dim attributes As List(Of Attribute) = Attribute.GetCustomAttributes(typClass).ToList()
            ' Do we have any TBL attributes ?
            If attributes.Count <> 0 Then
                ' Only an attribute whose type is exactly cls_Sync.Table is taken, the first one
                ' if there are several; a subclass of it fails this equality test. Without it,
                ' SyncConfigClassAttributes stays unset and ValidateSyncConfig reports the missing
                ' attribute.
                Dim typTableAttribute As cls_Sync.Table = attributes.Where(Function(f) f.GetType = GetType(cls_Sync.Table)).FirstOrDefault
                'Add the [Table] attribute to the SyncConfig object
                If typTableAttribute IsNot Nothing Then
                    ' GetClassDependants and ValidateSyncConfig later read this attribute's Name,
                    ' SyncType and ClassLevelDependants.
                    typSyncConfig.SyncConfigClassAttributes = typTableAttribute
                End If
            End If
            ' Class Properties
            For Each pClassProperty As PropertyInfo In typClass.GetProperties
                ' If the property has the [FieldAttribute] populate with the attributes and add it to the list
                Dim typPropertyAttribute As cls_Sync.Field = pClassProperty.GetCustomAttributes.Where(Function(p) CType(p.TypeId, Type) = GetType(cls_Sync.Field)).FirstOrDefault
                ' An attribute's TypeId is its type by default, so this finds the first attribute
                ' of exactly type cls_Sync.Field. Every attributed property is recorded in
                ' SyncConfigClassFields, but only those with Sync = True add a column name, taken
                ' from DBFieldName when set and otherwise from the property name. Example:
                ' property Code with DBFieldName "ProductCode" and Sync True adds "ProductCode";
                ' with an empty DBFieldName it adds "Code".
                If typPropertyAttribute IsNot Nothing Then
                    Dim typClassField As New cls_Sync.ClassField With {
                        .Name = pClassProperty.Name,
                        .FieldAttributes = typPropertyAttribute,
                        .FieldType = pClassProperty.PropertyType
                        }
                    typSyncConfig.SyncConfigClassFields.Add(typClassField)
                    ' Add it to the sync coloumn list
                    If typPropertyAttribute.Sync = True Then
                        If typPropertyAttribute.DBFieldName = String.Empty Then
                            typSyncConfig.SyncColumns.Add(pClassProperty.Name)
                        Else
                            typSyncConfig.SyncColumns.Add(typPropertyAttribute.DBFieldName)
                        End If
                    End If
                End If
            Next
            ' Class Fields
            For Each fClassField As FieldInfo In typClass.GetFields
                ' If the field has the [FieldAttribute] populate with the attributes and add it to the list
                Dim typFieldAttribute As cls_Sync.Field = fClassField.GetCustomAttributes.Where(Function(p) CType(p.TypeId, Type) = GetType(cls_Sync.Field)).FirstOrDefault
                ' Public fields follow the same rules as properties and are scanned after them.
                ' SyncColumns therefore lists property columns first and field columns second.
                If typFieldAttribute IsNot Nothing Then
                    Dim typClassField As New cls_Sync.ClassField With {
                        .Name = fClassField.Name,
                        .FieldAttributes = typFieldAttribute,
                        .FieldType = fClassField.FieldType
                        }
                    typSyncConfig.SyncConfigClassFields.Add(typClassField)
                    ' Add it to the sync coloumn list
                    If typFieldAttribute.Sync = True Then
                        If typFieldAttribute.DBFieldName = String.Empty Then
                            typSyncConfig.SyncColumns.Add(fClassField.Name)
                        Else
                            typSyncConfig.SyncColumns.Add(typFieldAttribute.DBFieldName)
                        End If
                    End If
                End If
            Next
            ' Get the sync config post and pre process classes
            typSyncConfig.SyncConfigProcesses = clsSyncConfigProcess.GetSyncConfigProcess(typSyncConfig, typConnection)
            Return typSyncConfig
        Catch ex As Exception
            ' Any exception makes the function return Nothing, because the catch has no Return.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Execute the sync config processes
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="runMode">Type of execution PreProcess, PostProcess, NoProcess</param>
    ''' <param name="processHost">Execution host WebAPI, WinForms, WebApp</param>
    ''' <param name="syncConfig">Main sync config object</param>
    ''' <param name="parameter">Parameters</param>
    ''' <param name="processResults">The results that were synced</param>
    ''' <returns>List(Of cls_Sync.SyncResult)</returns>
    ''' <remarks></remarks>
    Public Shared Function ExecuteSyncConfigProcess(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    runMode As cls_SyncConfigProcess.SyncRunMode,
                                                    processHost As cls_SyncConfigProcess.SyncHost,
                                                    syncConfig As cls_SyncConfig,
                                                    parameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                    processResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Runs the configured processes whose RunMode and Host both match, in list order, by
        ' invoking each named static method. Returns True when none match or all were invoked.
        ' Returns False as soon as a process's class is not loaded or its method is not found,
        ' after any earlier processes have already run. The Boolean that each invoked method
        ' returns is not read, so a post-process reporting False still leaves this result True.
        Dim blnResults As Boolean = False
        Try
            ' Check if the config has any methods assigned to it
            If syncConfig.SyncConfigProcesses.Count > 0 Then
                'Filter only to include required run mode
                Dim processes As List(Of cls_SyncConfigProcess) = syncConfig.SyncConfigProcesses.Where(Function(p) p.RunMode = runMode And p.Host = processHost).ToList
                If processes.Count > 0 Then
                    For Each process As cls_SyncConfigProcess In processes
                        ' Does the cls exist?
                        If ClassExists(process.MethodAssemblyName, process.MethodClassName, typConnection) = False Then
                            ' A process whose class is not loaded stops the run, and later
                            ' processes do not execute.
                            blnResults = False
                            Return blnResults
                        Else
                            Dim t As Type = process.MethodType
                            ' The lookup is static-only, public or private, and case-insensitive.
                            ' A configured name such as "postprocesssalesorders" therefore finds
                            ' PostProcessSalesOrders, and private methods such as the testing ones
                            ' below are reachable. Two overloads with the same name make GetMethod
                            ' throw, and the catch turns that into False.
                            Dim mi As MethodInfo = t.GetMethod(process.MethodName, BindingFlags.Static Or BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.NonPublic)
                            ' An unknown method name returns False. The invocation passes exactly
                            ' three arguments, so the target must take (connection, parameter,
                            ' results); any other signature throws and ends in False. Invoke
                            ' ignores MethodObject for static methods. An exception raised inside
                            ' the target arrives wrapped and also ends in False.
                            If mi Is Nothing Then
                                Return blnResults
                            Else
                                'Execute the method
                                mi.Invoke(process.MethodObject, {typConnection, parameter, processResults})
                            End If
                        End If
                    Next
                End If
            End If
            ' Reached only after every matching process was found and invoked.
            blnResults = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResults
    End Function
    ''' <summary>
    ''' Get the sync config class object
    ''' </summary>
    ''' <param name="syncConfig">Sync config for the table being synced</param>
    ''' <returns>ObjectHandler</returns>
    ''' <remarks></remarks>
    Private Shared Function GetClassObject(syncConfig As cls_SyncConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As ObjectHandle
        ' Creates the configured class through Activator.CreateInstance with an assembly name and
        ' a type name, which returns an ObjectHandle to unwrap. ClassExists is checked first, so a
        ' type in an assembly not yet loaded is treated as missing and Nothing is returned.
        Try
            If ClassExists(syncConfig.AssemblyName, syncConfig.SyncClassType, typConnection) Then
                Return Activator.CreateInstance(syncConfig.AssemblyName, syncConfig.SyncClassType)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Get an instance of the sync config class
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="typSyncConfig">sync config object</param>
    ''' <returns>cls_SyncConfig</returns>
    ''' <remarks></remarks>
    Private Shared Function GetSyncConfigInstance(typConnection As LANTAVIA.Interfaces.IConnectionVars, typSyncConfig As cls_SyncConfig) As cls_SyncConfig
        ' Attaches the ISyncConfigMethod implementation that matches the config type:
        ' DBStructure.clsSync for SyncClass and DBStructure.cls_ParamSync for ParamClass. Any
        ' other type leaves SyncConfigClassMethod untouched. Returns the same object it was given,
        ' or Nothing on exception.
        Try
            Dim objObjectHandler As ObjectHandle = Nothing

            If typSyncConfig.SyncConfigType = SyncConfigType.SyncClass Then
                ' Each call creates a new helper instance, so configs do not share helper state.
                objObjectHandler = Activator.CreateInstance("DBStructure", "DBStructure.clsSync")
            ElseIf typSyncConfig.SyncConfigType = SyncConfigType.ParamClass Then
                objObjectHandler = Activator.CreateInstance("DBStructure", "DBStructure.cls_ParamSync")
            End If
            If objObjectHandler IsNot Nothing Then
                ' The cast throws if the created helper does not implement ISyncConfigMethod, and
                ' this function then returns Nothing.
                typSyncConfig.SyncConfigClassMethod = CType(objObjectHandler.Unwrap(), ISyncConfigMethod)
            End If
            Return typSyncConfig
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Build a sync config object from a data row
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="drSyncConfig">sync config row</param>
    ''' <returns>cls_SyncConfig</returns>
    ''' <remarks></remarks>
    Private Shared Function GetSyncConfigObject(typConnection As LANTAVIA.Interfaces.IConnectionVars, drSyncConfig As DataRow) As cls_SyncConfig
        ' Maps one row shaped like GetSQL_SyncConfigExtra's output. It needs joined columns such
        ' as SyncDirection, Source, Destination, BothWayFlag and WarehouseCode, which the plainer
        ' GetSQL_SyncConfig query does not return. GUIDs and last-sync IDs map NULL to Guid.Empty
        ' or 0, and NULL dates keep their default. Other columns are assigned directly, so a NULL
        ' there throws. On exception the partly filled object is still returned, holding every
        ' field set before the failing column.
        Dim typSyncConfig As New cls_SyncConfig
        Try
            typSyncConfig.ID = drSyncConfig.Item("ID")
            typSyncConfig.FullClassName = drSyncConfig.Item("ClassName").ToString
            typSyncConfig.SyncDirectionParamID = drSyncConfig.Item("SyncDirectionParamID")
            typSyncConfig.SyncDirectionText = drSyncConfig.Item("SyncDirection").ToString
            typSyncConfig.Source = drSyncConfig.Item("Source").ToString
            typSyncConfig.Destination = drSyncConfig.Item("Destination").ToString
            typSyncConfig.BothWayFlag = drSyncConfig.Item("BothWayFlag")
            typSyncConfig.ChunkSizeGET = drSyncConfig.Item("ChunkSizeGET")
            typSyncConfig.ChunkSizePOST = drSyncConfig.Item("ChunkSizePOST")
            ' Parsing through ToString accepts both uniqueidentifier values and GUID text in the
            ' cell.
            typSyncConfig.LastGetSyncGUID = If(DBNull.Value.Equals(drSyncConfig.Item("LastGetSyncGUID")), Guid.Empty, Guid.Parse(drSyncConfig.Item("LastGetSyncGUID").ToString))
            typSyncConfig.LastPostSyncGUID = If(DBNull.Value.Equals(drSyncConfig.Item("LastPostSyncGUID")), Guid.Empty, Guid.Parse(drSyncConfig.Item("LastPostSyncGUID").ToString))
            typSyncConfig.LastPostSyncID = If(DBNull.Value.Equals(drSyncConfig.Item("LastPostSyncID")), 0, drSyncConfig.Item("LastPostSyncID"))
            typSyncConfig.LastGetSyncID = If(DBNull.Value.Equals(drSyncConfig.Item("LastGetSyncID")), 0, drSyncConfig.Item("LastGetSyncID"))
            typSyncConfig.WarehouseId = drSyncConfig.Item("WarehouseId")
            typSyncConfig.WarehouseCode = drSyncConfig.Item("WarehouseCode").ToString
            typSyncConfig.Active = Convert.ToBoolean(drSyncConfig.Item("Active"))
            typSyncConfig.GUID = If(DBNull.Value.Equals(drSyncConfig.Item("GUID")), Guid.Empty, Guid.Parse(drSyncConfig.Item("GUID").ToString))
            typSyncConfig.SyncStatus = drSyncConfig.Item("SyncStatus")
            typSyncConfig.SyncInterval = drSyncConfig.Item("SyncInterval")
            If drSyncConfig.Item("LastUpdated") IsNot DBNull.Value Then
                ' Each date goes through text and CDate, so parsing follows the current culture.
                ' The DateTimeOffset built from the resulting DateTime then carries the local
                ' machine's offset.
                typSyncConfig.LastUpdated = New DateTimeOffset(CDate(drSyncConfig.Item("LastUpdated").ToString))
            End If
            If drSyncConfig.Item("SyncRequestDateTime") IsNot DBNull.Value Then
                typSyncConfig.SyncRequestDateTime = New DateTimeOffset(CDate(drSyncConfig.Item("SyncRequestDateTime").ToString))
            End If
            If drSyncConfig.Item("LastGetSyncDateTime") IsNot DBNull.Value Then
                typSyncConfig.LastGetSyncDateTime = New DateTimeOffset(CDate(drSyncConfig.Item("LastGetSyncDateTime").ToString))
            End If
            If drSyncConfig.Item("LastPostSyncDateTime") IsNot DBNull.Value Then
                typSyncConfig.LastPostSyncDateTime = New DateTimeOffset(CDate(drSyncConfig.Item("LastPostSyncDateTime").ToString))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSyncConfig
    End Function
    ''' <summary>
    ''' Get the sync config data
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="syncConfigGUID">filter the records</param>
    ''' <returns>DataSet</returns>
    ''' <remarks></remarks>
    Private Shared Function GetSyncConfigData(typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional syncConfigGUID As String = "") As DataSet
        ' Runs the single-GUID query. An Errors result is reported, but the DataSet is still
        ' returned, possibly without tables, so callers that index Tables(0) will then throw.
        Dim dtsSyncConfig As New DataSet
        Try
            Dim sSQL As String = GetSQL_SyncConfigExtra(typConnection, syncConfigGUID)
            dtsSyncConfig = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsSyncConfig) = TrueFalseErrorType.Errors Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsSyncConfig
    End Function
    ''' <summary>
    ''' Update the sync config
    ''' </summary>
    ''' <param name="typSyncConfig">sync config to update</param>
    ''' <param name="typConnection">Connection Object</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateSyncConfig(typSyncConfig As cls_SyncConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Runs the UPDATE text from GetSQL_Update_SyncConfig. On failure the connector's stored
        ' error is reported and then cleared, so a later call does not pick up a stale error.
        Dim blnResult As Boolean = False
        Try
            Dim SQLStatement As String = clsSyncConfig.GetSQL_Update_SyncConfig(typSyncConfig, typConnection)
            blnResult = typConnection.dbcConnector.ExecSQL(SQLStatement)
            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Insert a cls_SyncConfig object into the SyncConfig table
    ''' </summary>
    ''' <param name="typSyncConfig">Object to insert</param>
    ''' <param name="typConnection">Connection object</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertSyncConfig(typSyncConfig As cls_SyncConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' Sync-by-ID mode is read from SystemInfo on every insert. In that mode the caller's ID is
        ' written and kept. Otherwise the connector's Identity, the ID just generated, is copied
        ' into the object, and UpdateSyncConfigs writes it back into its row.
        Dim blnResult As Boolean = False
        Try
            Dim blnSyncByID As Boolean = CheckIsSyncByID(typConnection)
            Dim SQLStatement As String = clsSyncConfig.GetSQL_Insert_SyncConfig(typSyncConfig, typConnection, blnSyncByID)
            blnResult = typConnection.dbcConnector.ExecSQL(SQLStatement)
            If blnResult And Not blnSyncByID Then typSyncConfig.ID = typConnection.dbcConnector.Identity
            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Get insert statement for the sync config object
    ''' </summary>
    ''' <param name="typSyncConfig">object to insert</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_SyncConfig(typSyncConfig As cls_SyncConfig,
                                                    typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    bSyncByID As Boolean) As String

        ' Builds a T-SQL batch guarded by IF NOT EXISTS, so the insert is skipped when a row with
        ' the same GUID already exists (or the same ID, in sync-by-ID mode). An empty
        ' FullClassName is reported and "" is returned. Example in GUID mode: " IF NOT
        ' EXISTS(SELECT ID FROM SyncConfig WHERE GUID = '…') BEGIN INSERT INTO [SyncConfig] (
        ' [ClassName] , … ) VALUES ( … ) END".
        GetSQL_Insert_SyncConfig = ""
        Dim stbSQL As String = ""

        Try
            With typSyncConfig
                If .FullClassName = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[ClassName] cannot be empty.", MsgBoxStyle.Critical)
                    Return stbSQL
                End If
                'Check if the record exists first
                If bSyncByID Then
                    ' IDENTITY_INSERT must be on before an explicit value can go into the identity
                    ' column. It is switched off at the end of the batch so later inserts get
                    ' generated IDs again.
                    stbSQL &= " SET IDENTITY_INSERT SyncConfig ON "
                    ' In sync-by-ID mode existence is tested by ID; ID 42, for example, gives "IF
                    ' NOT EXISTS(SELECT ID FROM SyncConfig WHERE ID = 42)".
                    stbSQL &= " IF NOT EXISTS(SELECT ID FROM SyncConfig WHERE ID = " & .ID & ")"
                Else
                    stbSQL &= " IF NOT EXISTS(SELECT ID FROM SyncConfig WHERE GUID = '" & .GUID.ToString & "')"
                End If
                stbSQL &= " BEGIN "
                stbSQL &= " INSERT INTO [SyncConfig] "
                stbSQL &= " ( "
                ' The column list and the VALUES list must stay in the same order, with 18
                ' columns, or 19 including ID. A new column has to be added at the same position
                ' in both lists.
                If bSyncByID Then
                    stbSQL &= "  [ID], "
                End If
                stbSQL &= "  [ClassName] "
                stbSQL &= ", [SyncDirectionParamID] "
                stbSQL &= ", [SyncRequestDateTime] "
                stbSQL &= ", [LastUpdated] "
                stbSQL &= ", [LastGetSyncDateTime] "
                stbSQL &= ", [LastGetSyncGUID] "
                stbSQL &= ", [LastPostSyncDateTime] "
                stbSQL &= ", [LastPostSyncGUID] "
                stbSQL &= ", [LastPostSyncID] "
                stbSQL &= ", [LastGetSyncID] "
                stbSQL &= ", [Active] "
                stbSQL &= ", [GUID] "
                stbSQL &= ", [ChunkSizeGET] "
                stbSQL &= ", [ChunkSizePOST] "
                stbSQL &= ", [WarehouseId] "
                stbSQL &= ", [UpdateDateTimeOffset] "
                stbSQL &= ", [SyncInterval] "
                stbSQL &= ", [SyncStatus] "
                stbSQL &= " ) "
                stbSQL &= " VALUES "
                stbSQL &= " ( "
                If bSyncByID Then
                    ' The ID value goes first to line up with the [ID] column that is added first
                    ' above.
                    stbSQL &= .ID & ", "
                End If
                stbSQL &= "  " & typConnection.dbcConnector.Str2SQL(.FullClassName)
                stbSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SyncDirectionParamID)
                ' Dates use "yyyy-MM-dd hh:mm:ss tt zzz" with the invariant culture: a 12-hour
                ' clock with AM/PM followed by the offset. A time of 14:05:09 at +10:00 is
                ' therefore written as "02:05:09 PM +10:00" whatever the machine's culture.
                stbSQL &= ", '" & .SyncRequestDateTime.ToString("yyyy-MM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", '" & .LastUpdated.ToString("yyyy-MM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", '" & .LastGetSyncDateTime.ToString("yyyy-MM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString)
                stbSQL &= ", '" & .LastPostSyncDateTime.ToString("yyyy-MM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString)
                stbSQL &= ", " & .LastPostSyncID
                stbSQL &= ", " & .LastGetSyncID
                ' Active is concatenated as "True" or "False". SQL Server converts those strings
                ' to BIT 1 or 0, and the outer CAST turns that into INT.
                stbSQL &= ", CAST(CAST('" & typSyncConfig.Active & "' AS BIT) AS INT)"
                stbSQL &= ", '" & .GUID.ToString & "'"
                stbSQL &= ", " & .ChunkSizeGET
                stbSQL &= ", " & .ChunkSizePOST
                stbSQL &= ", " & .WarehouseId
                ' UpdateDateTimeOffset takes the server's clock, while LastUpdated carries the
                ' object's own value.
                stbSQL &= ", SYSDATETIMEOFFSET()"
                stbSQL &= ", " & .SyncInterval
                stbSQL &= ", " & .SyncStatus
                stbSQL &= " ) "
                stbSQL &= " END"
                If bSyncByID Then
                    stbSQL &= " SET IDENTITY_INSERT SyncConfig OFF "
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' After an exception "" is returned, so no partial statement reaches the connector.
            stbSQL = ""
        End Try

        Return stbSQL

    End Function
    ''' <summary>
    ''' Get the sync config object update SQL statement
    ''' </summary>
    ''' <param name="typSyncConfig">object to update</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_SyncConfig(typSyncConfig As cls_SyncConfig, typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Builds an UPDATE of every stored column, keyed by ID. It differs from the insert in
        ' several ways. Dates use "yyyy-MMM-dd", which gives the invariant month abbreviation such
        ' as "Jan", and LastUpdated takes the server clock. Active is written as 1 or 0, GUID is
        ' quoted through Str2SQL, and UpdateDateTimeOffset is left unchanged. An empty
        ' FullClassName is reported and "" returned.
        GetSQL_Update_SyncConfig = ""
        Dim stbSQL As String = ""

        Try

            With typSyncConfig
                If .FullClassName = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[ClassName] cannot be empty.", MsgBoxStyle.Critical)
                    Return stbSQL
                End If

                stbSQL = " UPDATE [SyncConfig] "
                stbSQL &= " SET "
                stbSQL &= "  [ClassName] = " & typConnection.dbcConnector.Str2SQL(.FullClassName)
                stbSQL &= ", [SyncDirectionParamID] = " & typConnection.dbcConnector.Str2SQL(.SyncDirectionParamID)
                stbSQL &= ", [SyncRequestDateTime] = '" & .SyncRequestDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", [LastUpdated] = SYSDATETIMEOFFSET()"
                stbSQL &= ", [LastGetSyncDateTime] = '" & typSyncConfig.LastGetSyncDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", [LastGetSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastGetSyncGUID.ToString)
                stbSQL &= ", [LastPostSyncDateTime] = '" & typSyncConfig.LastPostSyncDateTime.ToString("yyyy-MMM-dd hh:mm:ss tt zzz", System.Globalization.CultureInfo.InvariantCulture) & "'"
                stbSQL &= ", [LastPostSyncGUID] = " & typConnection.dbcConnector.Str2SQL(.LastPostSyncGUID.ToString)
                stbSQL &= ", [LastPostSyncID] = " & .LastPostSyncID
                stbSQL &= ", [LastGetSyncID] = " & .LastGetSyncID
                ' IIf evaluates both branches and returns an Object, which concatenates as "1" or
                ' "0".
                stbSQL &= ", [Active] = " & IIf(typSyncConfig.Active = True, 1, 0)
                stbSQL &= ", [GUID] = " & typConnection.dbcConnector.Str2SQL(.GUID.ToString)
                stbSQL &= ", [ChunkSizeGET] = " & .ChunkSizeGET
                stbSQL &= ", [ChunkSizePOST] = " & .ChunkSizePOST
                stbSQL &= ", [WarehouseId] = " & .WarehouseId
                stbSQL &= ", [SyncInterval] = " & .SyncInterval
                stbSQL &= ", [SyncStatus] = " & .SyncStatus
                stbSQL &= " WHERE "
                stbSQL &= " [ID] "
                stbSQL &= " = "
                ' The statement ends with the ID; ID 15, for example, gives " WHERE  [ID]  = 15".
                stbSQL &= typSyncConfig.ID
            End With

            Return stbSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' get the SQL to delete a sync config object
    ''' </summary>
    ''' <param name="typSyncConfig">object to delete</param>
    ''' <param name="typConnection">connection object</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_SyncConfig(typSyncConfig As cls_SyncConfig,
                                                     typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        ' Returns "DELETE [SyncConfig] WHERE [ID] = n" for the config's ID. The text is only built
        ' here, not run.
        GetSQL_Delete_SyncConfig = ""

        Try

            GetSQL_Delete_SyncConfig = " DELETE [SyncConfig] "
            GetSQL_Delete_SyncConfig &= " WHERE "
            GetSQL_Delete_SyncConfig &= " [ID] = " & typSyncConfig.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' Get sync config GET SQL statement
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="sCondition">Condition</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_SyncConfig(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                              Optional ByVal sCondition As String = "") As String

        ' Returns a SELECT from the SyncConfig table alone, with sCondition appended exactly as
        ' given, so a condition must start with its own " WHERE". Its column list has no Param or
        ' warehouse columns. It therefore serves checks such as IsExist_SyncConfig rather than
        ' GetSyncConfigObject.
        GetSQL_SyncConfig = ""

        Try

            GetSQL_SyncConfig = " SELECT "
            GetSQL_SyncConfig &= "  [ID] "
            GetSQL_SyncConfig &= ", [ClassName] "
            GetSQL_SyncConfig &= ", [SyncDirectionParamID] "
            GetSQL_SyncConfig &= ", [SyncRequestDateTime] "
            GetSQL_SyncConfig &= ", [LastUpdated] "
            GetSQL_SyncConfig &= ", [LastSyncDateTime] "
            GetSQL_SyncConfig &= ", [LastSyncGUID] "
            GetSQL_SyncConfig &= ", [Active] "
            GetSQL_SyncConfig &= ", [GUID] "
            GetSQL_SyncConfig &= ", [ChunkSizeGET] "
            GetSQL_SyncConfig &= ", [ChunkSizePOST] "
            GetSQL_SyncConfig &= ", [WarehouseId] "
            GetSQL_SyncConfig &= ", [UpdateDateTimeOffset] "
            GetSQL_SyncConfig &= ", [SyncInterval] "
            GetSQL_SyncConfig &= ", [SyncStatus] "
            GetSQL_SyncConfig &= " FROM [SyncConfig] "

            GetSQL_SyncConfig &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Selects configs together with their direction's Param row (description, source and
    ''' destination text, both-way flag) and their warehouse code. The LEFT JOINs keep configs whose
    ''' direction or warehouse has no matching row, leaving those columns NULL. The text always ends
    ''' in a WHERE clause, which is why callers can append " AND …".
    ''' </summary>
    Public Shared Function GetSQL_SyncConfigExtra(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                  Optional syncConfigGUID As String = "") As String

        GetSQL_SyncConfigExtra = ""
        Try
            ' An empty GUID is treated the same as passing no filter.
            If syncConfigGUID = Guid.Empty.ToString Then
                syncConfigGUID = ""
            End If
            GetSQL_SyncConfigExtra = "SELECT "
            GetSQL_SyncConfigExtra &= "  SyncConfig.[ID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[ClassName] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncDirectionParamID] "
            GetSQL_SyncConfigExtra &= ", Param.Description AS SyncDirection"
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastUpdated] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastGetSyncDateTime] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastPostSyncDateTime] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[Active] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[ChunkSizeGET] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[ChunkSizePOST] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncRequestDateTime] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastGetSyncGUID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastPostSyncGUID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastPostSyncID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastGetSyncID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[WarehouseId] "
            GetSQL_SyncConfigExtra &= ", [WMS_Warehouse].[Code] As WarehouseCode"
            GetSQL_SyncConfigExtra &= ", SyncConfig.[GUID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[UpdateDateTimeOffset] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncInterval] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncStatus] "
            GetSQL_SyncConfigExtra &= ", Param.TextField1 As Source "
            GetSQL_SyncConfigExtra &= ", Param.TextField2 As Destination "
            ' A NULL flag becomes 0 and the CAST yields a BIT, so GetSyncConfigObject always reads
            ' a Boolean-compatible BothWayFlag.
            GetSQL_SyncConfigExtra &= ", CAST(Case When Param.FlagField1 Is NULL Then 0 Else FlagField1 End As BIT) As BothWayFlag "
            GetSQL_SyncConfigExtra &= " FROM [SyncConfig] "
            GetSQL_SyncConfigExtra &= " LEFT JOIN Param "
            GetSQL_SyncConfigExtra &= " On SyncConfig.SyncDirectionParamID = Param.ID "
            GetSQL_SyncConfigExtra &= " LEFT JOIN WMS_Warehouse "
            GetSQL_SyncConfigExtra &= " On SyncConfig.WarehouseID = WMS_Warehouse.ID "
            ' With no filter the clause is "SyncConfig.GUID = COALESCE(NULL,SyncConfig.GUID)",
            ' which compares each GUID with itself and matches every row whose GUID is not NULL.
            ' With a filter, COALESCE yields the literal that Str2SQL produced. Rows with a NULL
            ' GUID match neither form, because NULL never compares equal.
            GetSQL_SyncConfigExtra &= " WHERE SyncConfig.GUID = COALESCE(" & If(syncConfigGUID = "", "NULL,SyncConfig.GUID", typConnection.dbcConnector.Str2SQL(syncConfigGUID) & ",SyncConfig.GUID") & ")"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Resolves each warehouse GUID to its local ID and filters with an IN list, skipping unknown
    ''' GUIDs. Example: GUIDs that resolve to 4 and 9 give "WHERE SyncConfig.WarehouseId IN (4,9)".
    ''' If none resolve, the clause is "IN (NULL)", which matches no rows, so an empty filter never
    ''' returns every config. The lookups run before the Try, so an exception there reaches the
    ''' caller.
    ''' </summary>
    Private Shared Function GetSQL_SyncConfigExtra(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                  warehouseGUIDs As List(Of Guid)) As String

        GetSQL_SyncConfigExtra = ""
        Dim sWarehouse As String = String.Empty
        For Each Gd As Guid In warehouseGUIDs
            Dim typWH As cls_WMS_Warehouse = clsWarehouse.GetWarehouseForGUID(typConnection, Gd)
            If typWH IsNot Nothing Then
                If sWarehouse <> String.Empty Then
                    sWarehouse &= ","
                End If
                sWarehouse &= typWH.ID.ToString
            End If
        Next
        Try
            GetSQL_SyncConfigExtra = "SELECT "
            GetSQL_SyncConfigExtra &= "  SyncConfig.[ID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[ClassName] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncDirectionParamID] "
            GetSQL_SyncConfigExtra &= ", Param.Description AS SyncDirection"
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastUpdated] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastGetSyncDateTime] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastPostSyncDateTime] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[Active] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[ChunkSizeGET] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[ChunkSizePOST] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncRequestDateTime] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastGetSyncGUID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[LastPostSyncGUID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.LastPostSyncID "
            GetSQL_SyncConfigExtra &= ", SyncConfig.LastGetSyncID "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[WarehouseId] "
            GetSQL_SyncConfigExtra &= ", [WMS_Warehouse].[Code] AS WarehouseCode"
            GetSQL_SyncConfigExtra &= ", SyncConfig.[GUID] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[UpdateDateTimeOffset] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncInterval] "
            GetSQL_SyncConfigExtra &= ", SyncConfig.[SyncStatus] "
            GetSQL_SyncConfigExtra &= ", Param.TextField1 AS Source "
            GetSQL_SyncConfigExtra &= ", Param.TextField2 AS Destination "
            GetSQL_SyncConfigExtra &= ", CAST(CASE WHEN Param.FlagField1 IS NULL THEN 0 ELSE FlagField1 END AS BIT) AS BothWayFlag "
            GetSQL_SyncConfigExtra &= " FROM [SyncConfig] "
            GetSQL_SyncConfigExtra &= " LEFT JOIN Param "
            GetSQL_SyncConfigExtra &= " ON SyncConfig.SyncDirectionParamID = Param.ID "
            GetSQL_SyncConfigExtra &= " LEFT JOIN WMS_Warehouse "
            GetSQL_SyncConfigExtra &= " ON SyncConfig.WarehouseID = WMS_Warehouse.ID "
            GetSQL_SyncConfigExtra &= " WHERE SyncConfig.WarehouseId IN (" & If(sWarehouse = String.Empty, "NULL", sWarehouse) & ")"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up the config's GUID by ID, then loads it through the GUID overload, so the result
    ''' includes dependants and validation errors. An unknown ID or a NULL GUID returns a new blank
    ''' cls_SyncConfig.
    ''' </summary>
    Public Shared Function GetSyncConfig(lSyncConfigID As Long, typConnection As LANTAVIA.Interfaces.IConnectionVars) As cls_SyncConfig
        GetSyncConfig = New cls_SyncConfig
        Try
            Dim dtsID As DataSet = typConnection.dbcConnector.GetDataSet("SELECT GUID FROM SyncConfig WHERE [ID] = " & lSyncConfigID)
            ' AndAlso ensures the GUID cell is read only when a row exists.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsID) = TrueFalseErrorType.FalseValue AndAlso Not IsDBNull(dtsID.Tables(0).Rows(0).Item("GUID")) Then
                GetSyncConfig = clsSyncConfig.GetSyncConfig(typConnection, dtsID.Tables(0).Rows(0).Item("GUID").ToString)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' True when some other row has this ClassName. lExceptID excludes the record being edited so
    ''' that it does not count as its own duplicate. Example: rows 5 and 8 both have class X, so
    ''' IsExist_SyncConfig("X", conn, 5) finds row 8 and returns True; with only row 5 present it
    ''' returns False. Query errors are reported and return False.
    ''' </summary>
    Public Shared Function IsExist_SyncConfig(sCode As String, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim blnResults As Boolean = False
        Try
            Dim SQLStatement As String = clsSyncConfig.GetSQL_SyncConfig(typConnection, " WHERE [ClassName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsSyncConfig As DataSet = typConnection.dbcConnector.GetDataSet(SQLStatement)
            ' DatasetIsEmpty returns FalseValue when rows exist, which is why the mapping to the
            ' result is inverted.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSyncConfig)
                Case TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.FalseValue
                    Return True
                Case TrueFalseErrorType.TrueValue
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResults
    End Function
    ''' <summary>
    ''' Reads SyncByID from the first SystemInfo row and returns True only when it equals
    ''' YesNoType.Yes. On a query error or no rows the Select falls through and the Function returns
    ''' its default of False. GUID matching is therefore the default mode.
    ''' </summary>
    Public Shared Function CheckIsSyncByID(typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            Dim dtsSystemInfo As DataSet = typConnection.dbcConnector.GetDataSet("SELECT SyncByID FROM SystemInfo")
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSystemInfo)
                Case TrueFalseErrorType.Errors
                    'ERROR
                Case TrueFalseErrorType.TrueValue
                    'No Data
                Case TrueFalseErrorType.FalseValue
                    Return dtsSystemInfo.Tables(0).Rows.Item(0).Item("SyncByID") = YesNoType.Yes
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception also gives False, the same answer as the error and no-data paths.
            Return False
        End Try
    End Function

#Region " -< TESTING >- "

    ''' <summary>
    ''' Private static methods with the (connection, parameter, results) signature that
    ''' ExecuteSyncConfigProcess invokes. Its NonPublic binding lets a config process reach them by
    ''' name. Each one only writes its name to the console and returns True.
    ''' </summary>
    Private Shared Function SomethingMethod_1(typConnection As LANTAVIA.Interfaces.IConnectionVars, typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            Console.WriteLine("Executing Method : SomethingMethod_1")
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    Private Shared Function SomethingMethod_2(typConnection As LANTAVIA.Interfaces.IConnectionVars, typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            Console.WriteLine("Executing Method : SomethingMethod_2")
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    Private Shared Function SomethingMethod_3(typConnection As LANTAVIA.Interfaces.IConnectionVars, typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter, lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            Console.WriteLine("Executing Method : SomethingMethod_3")
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds a table value constructor for joining as "(…) AS RESULTS(GUID)". A result whose GUID
    ''' is empty and that carries SyncResultGUIDs contributes those GUIDs instead of its own, and
    ''' every other result contributes its own GUID. Example: results A, then an empty one holding B
    ''' and C, then D, give "VALUES ('A')", ",('B')", ",('C')", ",('D')" on successive lines. An
    ''' empty list returns only "VALUES ", so callers check for results first.
    ''' </summary>
    Private Shared Function GetSQL_GUIDValues(lstProcessResults As List(Of cls_Sync.SyncResult)) As String
        Dim sSQL As New StringBuilder
        Dim blnIsFirst As Boolean = True
        sSQL.Append("VALUES ")
        For Each typSyncResult As cls_Sync.SyncResult In lstProcessResults
            ' blnIsFirst is shared by both branches, so commas separate entries whichever branch
            ' produced them.
            If typSyncResult.GUID = Guid.Empty AndAlso typSyncResult.SyncResultGUIDs IsNot Nothing Then
                For Each Gd As Guid In typSyncResult.SyncResultGUIDs
                    If Not blnIsFirst Then
                        sSQL.Append(",")
                    End If
                    blnIsFirst = False
                    sSQL.AppendLine("('" & Gd.ToString & "')")
                Next
                Continue For
            End If
            If Not blnIsFirst Then
                sSQL.Append(",")
            End If
            blnIsFirst = False
            ' A result whose GUID is empty but whose list is Nothing falls through to here and
            ' contributes its own empty GUID.
            sSQL.AppendLine("('" & typSyncResult.GUID.ToString & "')")
        Next
        Return sSQL.ToString
    End Function

#Region " -< WEB ENDPOINT FUNCTIONS >- "

    ''' <summary>
    ''' Updates the stock figures for the stock transactions that have just
    ''' been transferred.
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="typParameter">Parameters</param>
    ''' <param name="lstProcessResults">The results of the sync post</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostProcessStockTransactions(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                        typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                        lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Applies synced stock transactions to stock levels. For each result GUID it reads the
        ' matching transactions still flagged IsProcessed = 0, and applies each one in its own
        ' transaction, retrying after deadlocks while ShouldRetryDeadlock allows. A non-deadlock
        ' failure, or running out of retries, abandons that transaction, sets blnDeadLock and
        ' moves on, and the function then returns False. A query error returns False at once,
        ' leaving transactions already committed in place.
        Try
            Dim blnDeadLock As Boolean
            Dim stbSQL As New StringBuilder

            ' Having nothing to process counts as success.
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True

            LogData("------------------------------------------------------------------------------ Start ------------------------------------------------------------------------------")
            LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                'Need to wait until processed
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT * FROM WMS_StockTransaction WHERE GUID = ")
                stbSQL.AppendLine("'" & typProcessResult.GUID.ToString & "'")
                stbSQL.AppendLine(" AND IsProcessed = 0 ")
                LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL: " & stbSQL.ToString.Replace(vbNewLine, " "))
                Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case TrueFalseErrorType.Errors
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    ' Empty and non-empty results both continue; an empty table simply loops zero
                    ' times.
                    Case TrueFalseErrorType.TrueValue, TrueFalseErrorType.FalseValue
                        'Data, so continue
                End Select

                LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): dtsResults.Tables(0).Rows: " & dtsResults.Tables(0).Rows.Count)

                For i As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
                    ' Row i becomes a transaction object, and its quantity is logged before
                    ' applying.
                    Dim typTransaction As cls_WMS_StockTransaction = clsStockTransaction.Populate_WMS_StockTransaction(dtsResults, typConnection, i)
                    LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): TxnQty: " & typTransaction.Qty)

                    ' The retry counter is kept per stock transaction and handed to
                    ' ShouldRetryDeadlock, which decides whether another attempt is allowed.
                    Dim deadlockTries As Integer = 0
                    Dim success As Boolean = False
                    While Not success
                        LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): BeginTran")
                        ' A failed BeginTransaction falls through to the rollback path below, the
                        ' same as a failed update or commit.
                        success = typConnection.dbcConnector.BeginTransaction()
                        If success Then
                            ' The transaction is applied alone in a one-item list, so a retry
                            ' repeats only this item.
                            success = clsProductWarehouseBatchBin.UpdateStockLevels(New List(Of cls_WMS_StockTransaction) From {typTransaction}, typConnection, True, False, False)
                        End If

                        If success Then
                            success = typConnection.dbcConnector.CommitTransaction()
                        End If

                        LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): CommitTran")
                        If Not success Then
                            typConnection.dbcConnector.RollbackTransaction()
                            If clsCommonFunctions.IsDeadlock(typConnection.dbcConnector.GetErrorException, typConnection) Then
                                If clsCommonFunctions.ShouldRetryDeadlock(typConnection.dbcConnector, deadlockTries, typConnection) Then
                                    ' Continue While starts a new transaction for the same stock
                                    ' transaction.
                                    Continue While
                                Else
                                    blnDeadLock = True
                                    Exit While
                                End If
                            Else
                                'Not deadlock, so error
                                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                                ' A non-deadlock error is reported and then handled like exhausted
                                ' retries: this item is abandoned and the function will return
                                ' False.
                                blnDeadLock = True
                                Exit While
                            End If
                        End If
                    End While

                Next
            Next

            LogData("***** PostProcessStockTransactions (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Done")
            LogData("------------------------------------------------------------------------------ End ------------------------------------------------------------------------------")

            If blnDeadLock Then
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Used in an after sync process to update the InvoiceUpdated field on all invoices being pushed up to the server.  Also performs the BASCreation process
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="typParameter">Parameters</param>
    ''' <param name="lstProcessResults">The results of the sync post</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostProcessDebtorInvoice(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                    lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Makes sure each synced invoice marked as updated has its debtor posting. For each GUID
        ' it reads the invoice header plus FirstTransID, the first invoice-type debtor transaction
        ' tied to the invoice. For a credit note (CreditNotesInvoiceID > 0) that is one
        ' referencing the credited invoice and paying this one; otherwise it is one whose
        ' DocumentReferenceID is this invoice. An invoice marked updated with no such transaction
        ' is reset to not updated and Entered, then rerun through InvoiceUpdate.
        Try
            Dim stbSQL As New StringBuilder

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True
            ' The document type ID is the same for every invoice, so it is looked up once before
            ' the loop.
            Dim lDocTypeID As Long = clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice)
            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                stbSQL.Clear()
                'Need to ensure the Postprocessing has been done
                stbSQL.AppendLine("SELECT FMS_InvoiceHeader.*, (SELECT TOP 1 ID FROM FMS_DebtorTransaction WHERE DocumentTypeID = " & lDocTypeID)
                stbSQL.AppendLine("AND ((FMS_InvoiceHeader.CreditNotesInvoiceID > 0 AND FMS_DebtorTransaction.DocumentReferenceID = FMS_InvoiceHeader.CreditNotesInvoiceID")
                stbSQL.AppendLine(" AND FMS_DebtorTransaction.PaymentReferenceID = FMS_InvoiceHeader.ID) ")
                stbSQL.AppendLine(" OR (FMS_InvoiceHeader.CreditNotesInvoiceID = 0 AND FMS_DebtorTransaction.DocumentReferenceID = FMS_InvoiceHeader.ID))) AS FirstTransID ")
                stbSQL.AppendLine(" FROM FMS_InvoiceHeader ")
                stbSQL.AppendLine(" WHERE FMS_InvoiceHeader.GUID = '" & typProcessResult.GUID.ToString & "'")
                Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = TrueFalseErrorType.Errors Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                ' A GUID with no local invoice is skipped.
                If dtsResults.Tables(0).Rows.Count = 0 Then
                    Continue For
                End If

                For Each drInvoiceRow As DataRow In dtsResults.Tables(0).Rows
                    Dim typInvoiceHeader As cls_FMS_InvoiceHeader = clsInvoiceHeader.Populate_FMS_InvoiceHeader(drInvoiceRow, typConnection)
                    If typInvoiceHeader.InvoiceUpdated = YesNoType.Yes Then
                        ' A NULL FirstTransID gives "" as text and Val gives 0, so "no transaction
                        ' found" passes this test. Example: invoice 50 is not a credit note and no
                        ' debtor transaction references 50, so FirstTransID is NULL, becomes 0,
                        ' and the invoice is reprocessed.
                        If Val(drInvoiceRow.Item("FirstTransID").ToString) <= 0 Then
                            'Not updated yet
                            typInvoiceHeader.InvoiceUpdated = YesNoType.No
                            typInvoiceHeader.StatusID = clsParamVar.GetID(typConnection, "INVOICE_STATUS", eInvoiceStatus.Entered)
                            Dim typInvoiceUpdate As cls_InvoiceUpdate = clsInvoiceUpdate.GetInvoiceUpdateFromInvoice(typInvoiceHeader.ID, typConnection, typInvoiceHeader, False)
                            typInvoiceUpdate.BAS_Detail = New cls_FMS_BAS_Detail() {} ' to ensure we pick up the generated items / main ones will only be added based on the credit note BAS (if exists)
                            ' InvoiceUpdate's result is not read, so this function still returns
                            ' True if it fails.
                            clsInvoiceUpdate.InvoiceUpdate(typInvoiceUpdate, False, typConnection, True)
                        End If
                    End If
                Next
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs after menus sync. For each synced report-type menu it derives a new report code from
    ''' CustomDocumentID and stores the code's encrypted form in MenuName. It also renames the
    ''' [Function] row whose Code equals the old decrypted MenuName. Modified menus and the Function
    ''' renames are saved in one transaction. A failed save is rolled back and reported, yet the
    ''' function still returns True; only an exception returns False.
    ''' </summary>
    Public Shared Function PostProcessMenuStructure(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                    lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True

            Dim lstMenus As New List(Of cls_MenuStructure)
            Dim dtsMenus As DataSet
            Dim sSQL As String
            Dim dtrMenuStructure As DataRow
            Dim blnCommitOK As Boolean

            Dim blnIsFirst As Boolean = True
            ' One query fetches every synced menu. With two results the text is "SELECT * FROM
            ' MenuStructure WHERE GUID IN(<g1>, <g2>)", each GUID quoted by Str2SQL.
            sSQL = "SELECT * FROM MenuStructure WHERE GUID IN("
            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                If Not blnIsFirst Then
                    sSQL &= ", "
                End If
                blnIsFirst = False
                sSQL &= typConnection.dbcConnector.Str2SQL(typProcessResult.GUID.ToString)
            Next
            sSQL &= ")"

            dtsMenus = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only FalseValue, meaning rows came back, fills lstMenus.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsMenus) = TrueFalseErrorType.FalseValue Then

                For Each dtrMenuStructure In dtsMenus.Tables(0).Rows

                    lstMenus.Add(DBStructure.clsMenuStructure.Populate_MenuStructure(dtrMenuStructure, typConnection))

                Next
            End If

            ' The emptiness check is repeated only to report a query error, and in that case
            ' lstMenus stays empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsMenus)
                Case TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            'Do the Function code decryption after the decryption of the menu.
            Dim stbFunctionUpdate As New Text.StringBuilder
            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                'Only interested if the report is uploaded
                Dim typMenu As LANTAVIA.Entities.cls_MenuStructure = lstMenus.Where(Function(x) x.GUID = typProcessResult.GUID).FirstOrDefault()
                ' Only menus found among the fetched rows, with an ID above 0 and of report type,
                ' are renamed.
                If typMenu.ID > 0 And typMenu.MenuItemTypeEnum = enumLANTAVIAMenuItemType.Report Then
                    'Find the From Function where the CustomDocument ID is the one we are looking for
                    Dim sPreviousReportCode As String = typMenu.MenuName
                    ' Decrypt and Encrypt are used as changing the variable passed to them. After
                    ' this call sPreviousReportCode holds the plain old name, which becomes the
                    ' key of the Function row to rename.
                    Mod_GlobalVariables.gEncryption.Decrypt(sPreviousReportCode)
                    Dim sGEncryptKey As String = sPreviousReportCode

                    ' Example: CustomDocumentID 12 gives "mnudatawizardreport12". The plain text
                    ' goes into [Function].Code and the encrypted text into MenuName, following
                    ' the same pairing used to find the old values.
                    Dim sReportCode As String = "mnudatawizardreport" & typMenu.CustomDocumentID
                    Dim sNewReportCode As String = sReportCode
                    Mod_GlobalVariables.gEncryption.Encrypt(sReportCode)
                    typMenu.MenuName = sReportCode
                    typMenu._IsModified = True
                    ' One UPDATE line is added per report menu, and all of them run together after
                    ' the menu updates.
                    stbFunctionUpdate.AppendLine("UPDATE [Function] SET Code = " & typConnection.dbcConnector.Str2SQL(sNewReportCode) & " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sGEncryptKey))
                End If
            Next

            blnCommitOK = typConnection.dbcConnector.BeginTransaction

            If blnCommitOK Then

                For Each typMenuStructure As cls_MenuStructure In lstMenus

                    ' Menus changed by the loop above, or whose position changed, are written; the
                    ' others are left alone.
                    If typMenuStructure._IsModified = True Or typMenuStructure._PositionChanged Then
                        sSQL = DBStructure.clsMenuStructure.GetSQL_Update_MenuStructure(typMenuStructure, typConnection)

                        blnCommitOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                Next

                ' Function renames run only when the menu updates succeeded.
                If blnCommitOK Then
                    'Update Function menus
                    blnCommitOK = typConnection.dbcConnector.ExecSQL(stbFunctionUpdate.ToString)
                End If
            End If

            If blnCommitOK = True Then
                ' The commit happens only after both stages succeeded.
                blnCommitOK = typConnection.dbcConnector.CommitTransaction
            End If

            If blnCommitOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' Returns True even after a rollback, so the failure is visible only through the error
            ' handler.
            Return True

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Updates the SalesOrderID and also updates the CarrierID
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="typParameter">Parameters</param>
    ''' <param name="lstProcessResults">The results of the sync post</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostProcessSalesOrders(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                  typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                  lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Runs after sales orders sync and copies order fields into the linked invoice header, for
        ' the synced GUIDs only. The mapping is: NumField1 the order ID, ReceiverID the
        ' destination, NumField2 the salesman, NumField3 the warehouse, NumField4 the excise duty,
        ' NumField5 the delivery run, NumField6 the destination area, NumField7 the dispatch bin,
        ' NumField8 the carrier, and NumField9 the direct-invoice flag. Orders without a matching
        ' invoice drop out of the inner join. Returns False when the statement fails.
        Try
            Dim sbSQL As New StringBuilder
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True
            sbSQL.AppendLine("UPDATE FMS_InvoiceHeader SET NumField1 = SalesOrder.ID, ReceiverID = SalesOrder.DestinationID ")
            sbSQL.AppendLine(", NumField2 = SalesOrder.SalesmanID ")
            sbSQL.AppendLine(", NumField3 = SalesOrder.WarehouseID ")
            sbSQL.AppendLine(", NumField4 = SalesOrder.ExciseDutyAmount ")
            sbSQL.AppendLine(", NumField5 = SalesOrder.DeliveryRunID ")
            sbSQL.AppendLine(", NumField6 = SalesOrder.DestinationAreaID ")
            sbSQL.AppendLine(", NumField7 = SalesOrder.DispatchBinID ")
            sbSQL.AppendLine(", NumField8 = SalesOrder.CarrierID ")
            sbSQL.AppendLine(", NumField9 = SalesOrder.IsDirectInvoice ")
            sbSQL.AppendLine(" FROM SalesOrder ")
            sbSQL.AppendLine("INNER JOIN FMS_InvoiceHeader ON FMS_InvoiceHeader.ID = SalesOrder.InvoiceID ")
            ' The VALUES list joined as RESULTS(GUID) limits the update to the orders just synced.
            sbSQL.AppendLine("INNER JOIN (")
            sbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            sbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrder.GUID ")

            If Not typConnection.dbcConnector.ExecSQL(sbSQL.ToString) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs after sales order lines sync and, for the synced lines, issues one batch with two
    ''' updates. First, each invoice line matched by invoice header and TextField4 = LineNumber gets
    ''' the product ID in NumField9. Second, lines of despatched, dispatch-advice-received or
    ''' partially despatched orders get UnitCost and ProductCostProvisionalFlag from product costs.
    ''' CorrectSalesOrderWHCommitments then runs once per distinct warehouse of those lines.
    ''' Statement results are not checked, and the function returns True unless an exception occurs.
    ''' </summary>
    Public Shared Function PostProcessSalesOrderLines(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                  typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                  lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            Dim sbSQL As New StringBuilder
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True
            sbSQL.AppendLine("UPDATE FMS_InvoiceLines SET NumField9 = SalesOrderLine.ProductID ")
            sbSQL.AppendLine(" FROM SalesOrder ")
            sbSQL.AppendLine(" INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = SalesOrder.ID ")
            sbSQL.AppendLine("INNER JOIN FMS_InvoiceLines ON FMS_InvoiceLines.InvoiceHeaderID = SalesOrder.InvoiceID AND FMS_InvoiceLines.TextField4 = SalesOrderLine.LineNumber ")
            sbSQL.AppendLine("INNER JOIN (")
            sbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            sbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrderLine.GUID ")
            sbSQL.AppendLine()
            sbSQL.AppendLine("UPDATE SalesOrderLine Set UnitCost = ISNULL((Select TOP 1 CostPrice FROM ProductCost WHERE ProductID = SalesOrderLine.ProductID ")
            ' The cost is the latest ProductCost effective on or before the despatch date, or on
            ' or before the order date when there is no despatch date; no matching row gives 0.
            ' Example: costs of 10.00 from day 1 and 12.00 from day 20, with the order despatched
            ' on day 15, give 10.00, the top row by EffectiveDate DESC among those up to day 15.
            sbSQL.AppendLine(" And EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC), 0) ")
            sbSQL.AppendLine(", ProductCostProvisionalFlag = ISNULL((Select TOP 1 ProvisionalFlag FROM ProductCost WHERE ProductID = SalesOrderLine.ProductID ")
            sbSQL.AppendLine(" And EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC), 0) ")
            sbSQL.AppendLine(" FROM SalesOrderLine ")
            sbSQL.AppendLine(" INNER JOIN SalesOrder On SalesOrder.ID = SalesOrderLine.SalesOrderID ")
            sbSQL.AppendLine("INNER JOIN (")
            sbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            sbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrderLine.GUID ")
            ' The three status IDs are looked up from parameters and joined into an IN list.
            sbSQL.AppendLine(" WHERE SalesOrder.OperationalStatusID IN (" & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.Despatched))
            sbSQL.AppendLine("," & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.DispatchAdviceReceived))
            sbSQL.AppendLine("," & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", eSalesOrdPhysicalStatus.PARTIAL_DESPATCH))
            sbSQL.AppendLine(")")

            typConnection.dbcConnector.ExecSQL(sbSQL.ToString)
            sbSQL.Clear()
            ' Distinct warehouses of the synced lines, so each warehouse is corrected only once.
            sbSQL.AppendLine("SELECT DISTINCT SalesOrderLine.WarehouseID FROM SalesOrderLine INNER JOIN (")
            sbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            sbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = SalesOrderLine.GUID ")
            Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                Case TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueValue
                    'No data
                Case TrueFalseErrorType.FalseValue
                    'Data found
                    For Each typrow As DataRow In dtsResults.Tables(0).Rows
                        ' Each warehouse ID is passed as the procedure's argument, and procedure
                        ' results are not checked.
                        typConnection.dbcConnector.ExecSQL("EXEC CorrectSalesOrderWHCommitments " & typrow("WarehouseID"))
                    Next
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Creates the ReceiveStock Transactions
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="typParameter">Parameters</param>
    ''' <param name="lstProcessResults">The results of the sync post</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostProcessPurchaseOrderLines(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                         typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                         lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Runs after purchase order lines sync and finishes stock transfers. For each synced line
        ' it looks for the line's stock-transfer order that is allocated to header, not yet
        ' post-processed and not fully received. For each such order, one transaction creates the
        ' transfer adjust transactions and marks the order PostProcessed. Afterwards it sets
        ' LocalLandedUnitCost on synced stock-transfer lines from the matching sales order line
        ' cost, and corrects warehouse on-order quantities.
        Try
            Dim stbSQL As New StringBuilder
            Dim dtsPOHeaders As DataSet
            Dim typPurchaseOrder As cls_PurchaseOrder = Nothing
            Dim blnCommitOK As Boolean = True

            LogData("***** PostProcessPurchaseOrderLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            'Make sure that all goods in transits poheaderIDs are assigned to the correct purchase order.
            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True
            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT DISTINCT PurchaseOrder.ID AS PurchaseOrderID")
                stbSQL.AppendLine(" FROM PurchaseOrderLine")
                stbSQL.AppendLine(" INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID ")
                stbSQL.AppendLine(" WHERE PurchaseOrder.PostProcessed = 0 ")
                stbSQL.AppendLine(" AND PurchaseOrder.OrderTypeID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.StockTransfer))
                ' Only lines not fully received qualify: ordered 10 and received 10 is excluded,
                ' while ordered 10 and received 6 is included.
                stbSQL.AppendLine(" AND PurchaseOrderLine.QtyOrdered <> PurchaseOrderLine.QtyReceived ")
                stbSQL.AppendLine(" AND PurchaseOrder.StatusID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.AllocatedToHeader))
                stbSQL.AppendLine(" AND PurchaseOrderLine.GUID = '" & typProcessResult.GUID.ToString & "'")
                dtsPOHeaders = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPOHeaders)
                    ' Unlike the other post-processes, a query error here is reported and only
                    ' that result is skipped.
                    Case TrueFalseErrorType.Errors
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Continue For
                    Case TrueFalseErrorType.TrueValue
                        Continue For
                    Case TrueFalseErrorType.FalseValue
                        'Data, so continue
                End Select

                For Each drPOHeaderRow As DataRow In dtsPOHeaders.Tables(0).Rows
                    ' Each order is loaded with its lines and flagged as a receipt before its
                    ' adjust transactions are created.
                    typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(drPOHeaderRow.Item("PurchaseOrderID"), typConnection, True)
                    clsPurchaseOrderLine.PopulatePurchaseOrderLines(typPurchaseOrder, typConnection, False)
                    typPurchaseOrder._IsReceipt = True

                    'Update the purchase order so that the audit trail records record the changed value coming from the server
                    typConnection.dbcConnector.BeginTransaction()

                    ' The +1 second here and the -1 second in the final update cancel out. An
                    ' order stamped T reads T+1s while its adjust transactions are created, and
                    ' reads T again after commit.
                    blnCommitOK = typConnection.dbcConnector.ExecTransaction("UPDATE PurchaseOrder SET UpdateDateTimeOffset = DATEADD(S, 1, UpdateDateTimeOffset) WHERE ID = " & typPurchaseOrder.ID)
                    LogData("***** PostProcessPurchaseOrderLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Calling CreateStockTransferAdjustTransactions...")
                    If blnCommitOK Then
                        blnCommitOK = clsPurchaseOrderLine.CreateStockTransferAdjustTransactions(typPurchaseOrder, typConnection, False, False)
                    End If
                    If blnCommitOK Then
                        ' Setting PostProcessed = 1 removes the order from the query above. When
                        ' several lines of one order sync together, only the first line's pass
                        ' therefore creates its transactions.
                        blnCommitOK = typConnection.dbcConnector.ExecTransaction("UPDATE PurchaseOrder SET PostProcessed = " & 1 & ", UpdateDateTimeOffset = DATEADD(S, -1, UpdateDateTimeOffset) WHERE ID = " & typPurchaseOrder.ID)
                    End If
                    If blnCommitOK Then
                        blnCommitOK = typConnection.dbcConnector.CommitTransaction
                    End If
                    ' A failed order is rolled back and reported, and the loop carries on with the
                    ' next order.
                    If Not blnCommitOK Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                Next


            Next

            stbSQL.Clear()
            ' Copies the sales order line's unit cost into the stock-transfer line's
            ' LocalLandedUnitCost, matched through PurchaseOrder.SalesOrderID and ProductID, only
            ' where the two values differ.
            stbSQL.AppendLine(" UPDATE PurchaseOrderLine SET LocalLandedUnitCost = SalesOrderLine.UnitCost ")
            stbSQL.AppendLine(" FROM PurchaseOrderLine ")
            stbSQL.AppendLine(" INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID ")
            stbSQL.AppendLine(" INNER JOIN SalesOrderLine ON SalesOrderLine.SalesOrderID = PurchaseOrder.SalesOrderID AND SalesOrderLine.ProductID = PurchaseOrderLine.ProductID ")
            stbSQL.AppendLine(" INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = PurchaseOrderLine.GUID ")
            stbSQL.AppendLine(" WHERE PurchaseOrder.OrderTypeID = " & clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.StockTransfer))
            stbSQL.AppendLine(" AND PurchaseOrderLine.LocalLandedUnitCost <> SalesOrderLine.UnitCost ")
            ' blnCommitOK is overwritten here, so the function's result reflects this update
            ' rather than the order transactions above.
            blnCommitOK = typConnection.dbcConnector.ExecSQL(stbSQL.ToString)

            'Fix the WH On Order Qtys
            stbSQL.Clear()
            ' Distinct warehouses of the synced lines' orders, each of which is passed to
            ' CorrectWHOnOrderQuantities below.
            stbSQL.AppendLine("SELECT DISTINCT PurchaseOrder.WarehouseID FROM PurchaseOrderLine INNER JOIN (")
            stbSQL.AppendLine(GetSQL_GUIDValues(lstProcessResults))
            stbSQL.AppendLine(") AS RESULTS(GUID) ON RESULTS.GUID = PurchaseOrderLine.GUID ")
            stbSQL.AppendLine(" INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID ")
            dtsPOHeaders = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPOHeaders)
                Case TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueValue
                    'No data
                Case TrueFalseErrorType.FalseValue
                    'Data found
                    For Each typrow As DataRow In dtsPOHeaders.Tables(0).Rows
                        typConnection.dbcConnector.ExecSQL("EXEC CorrectWHOnOrderQuantities " & typrow("WarehouseID"))
                    Next
            End Select
            Return blnCommitOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs after fix scripts sync and executes each synced script. The script text is split at
    ''' every "GO--RUNTOLINE" marker, ignoring case, and the pieces run in order inside the
    ''' transaction begun for that script. The first failing piece stops the rest, and a failure is
    ''' rolled back and reported. LastExecuted is stamped afterwards whether the script committed or
    ''' not. Only a query error or an exception returns False.
    ''' </summary>
    Public Shared Function PostProcessSyncFixScripts(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                     typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                     lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            Dim dtsScripts As DataSet
            Dim sSQL As String
            Dim blnCommitOk As Boolean

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True

            LogData("***** PostProcessSyncFixScripts (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            ' The join with RESULTS limits execution to the scripts just synced.
            sSQL = "SELECT ID, SQLStatement FROM SyncFixScripts"
            sSQL &= " INNER JOIN ("
            sSQL &= GetSQL_GUIDValues(lstProcessResults)
            sSQL &= ") AS RESULTS(GUID) ON RESULTS.GUID = SyncFixScripts.GUID "

            dtsScripts = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsScripts) = TrueFalseErrorType.Errors Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            ' No matching scripts counts as success.
            If dtsScripts.Tables(0).Rows.Count = 0 Then
                Return True
            End If

            For Each drfixRow As DataRow In dtsScripts.Tables(0).Rows
                ' BypassSafetyChecks is switched on for each script and off after it, and also in
                ' the catch, so it does not remain on for later connector use.
                typConnection.dbcConnector.BypassSafetyChecks = True
                typConnection.dbcConnector.BeginTransaction()
                'For some reason I'm unable to determine, when the script content has to be changed, it acts as if the text from the latest version is missing the first line
                'To bypass this we added all the scripts that must be run in over and over to run on last line resolving this. So, now we need to split the entry by GO --RUNTOLINE
                'Each must be treated as a separate transaction (no rollback)
                Dim allSplits() As String = Regex.Split(drfixRow.Item("SQLStatement").ToString, "GO--RUNTOLINE",
                                                        RegexOptions.IgnoreCase)

                For Each sSplitString As String In allSplits
                    sSQL = sSplitString
                    LogData("***** PostProcessSyncFixScripts (" & Threading.Thread.CurrentThread.ManagedThreadId & "): sSQL: " & sSQL)
                    blnCommitOk = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not blnCommitOk Then
                        Exit For
                    End If

                Next


                If blnCommitOk = True Then
                    blnCommitOk = typConnection.dbcConnector.CommitTransaction
                End If

                If blnCommitOk = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

                typConnection.dbcConnector.BypassSafetyChecks = False

                ' Runs after the commit or rollback, outside the transaction, using the local
                ' clock through Date2SQL.
                typConnection.dbcConnector.ExecSQL("UPDATE SyncFixScripts SET LastExecuted = " & typConnection.dbcConnector.Date2SQL(Now) & " WHERE ID = " & drfixRow.Item("ID"))
            Next

            Return True

        Catch ex As Exception
            typConnection.dbcConnector.BypassSafetyChecks = False
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Amends the CashReceiptHeaderID in FMS_DocumentApp
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="typParameter">Parameters</param>
    ''' <param name="lstProcessResults">The results of the sync post</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostProcessCashReceiptHeader(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                        typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                        lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Runs after receipt headers sync. For each synced header GUID it reads the header ID and
        ' FirstTransID, the first receipt-type debtor transaction for the customer that references
        ' this header. It passes both to PostProcessCashReceipt, which posts only when no such
        ' transaction exists. That function's result is not read, so this returns True unless a
        ' query fails or an exception occurs.
        Dim stbSQL As New StringBuilder
        Dim dtsResults As DataSet
        Dim blnCommitOk = True ' we are ignoring the exit value: returning true must commit current transaction (if started)
        Try

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True

            LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                'Need to ensure the Postprocessing has been done
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT FMS_CashReceiptsHeader.ID ")
                stbSQL.AppendLine(", (SELECT TOP 1 DebtorTrans.ID FROM FMS_DebtorTransaction AS DebtorTrans WHERE DebtorID = FMS_CashReceiptsHeader.CustomerID ")
                stbSQL.AppendLine(" AND DebtorTrans.TransactionTypeID = " & clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt))
                stbSQL.AppendLine(" AND DebtorTrans.PaymentReferenceID = FMS_CashReceiptsHeader.ID ")
                stbSQL.AppendLine(") AS FirstTransID ")
                stbSQL.AppendLine("FROM FMS_CashReceiptsHeader ")
                stbSQL.AppendLine("WHERE FMS_CashReceiptsHeader.GUID = '" & typProcessResult.GUID.ToString & "'")
                LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL " & stbSQL.ToString.Replace(vbNewLine, " "))
                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case TrueFalseErrorType.Errors
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.TrueValue, TrueFalseErrorType.FalseValue
                        'Data, so continue regardless
                        'Although we have no use for this I prefer to leave this statement in case we need other data from here
                End Select

                LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): dtsResults.Tables(0).Rows: " & dtsResults.Tables(0).Rows.Count)

                For Each drRow As DataRow In dtsResults.Tables(0).Rows
                    LogData("***** PostProcessCashReceiptHeader (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Into PostProcessCashReceipt, FirstTransID: " & Val(drRow.Item("FirstTransID").ToString))
                    ' Val turns a NULL FirstTransID's empty text into 0, which
                    ' PostProcessCashReceipt reads as "not yet posted".
                    PostProcessCashReceipt(typConnection, drRow.Item("ID"), Val(drRow.Item("FirstTransID").ToString))
                Next
            Next
            Return blnCommitOk
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Posts one synced receipt to debtor balances. It proceeds only when FolioNo is empty and no
    ''' receipt transaction exists. Paid and discount amounts are summed per debtor, with lines
    ''' lacking a debtor going to the customer, and unallocated cash and discount are added to the
    ''' customer. Posting happens only when paid plus unallocated equals TotalAmount; otherwise True
    ''' is returned without posting. A later call, such as from PostProcessCashReceiptLines, can
    ''' then post once the amounts agree.
    ''' </summary>
    Private Shared Function PostProcessCashReceipt(typConnection As LANTAVIA.Interfaces.IConnectionVars, lCashReceiptsHeaderID As Long, lFirstTransID As Long) As Boolean
        Dim stbSQL As New StringBuilder
        Dim blnCommitOK As Boolean = True
        Try
            Dim typCashReceipt As cls_FMS_CashReceiptsHeader
            Dim blnOKToPopulate As Boolean = True
            Dim typMonthlyMovement As cls_DebtorMonthlyMovement
            Dim typYearlyMovement As cls_YearlyMovement
            Dim firstMovement As Boolean = True
            Dim decTotalDistribAmount As Decimal
            Dim lDebtorID As Long

            Dim sCashReceiptsHeaderPrefix As String = ""
            typCashReceipt = clsCashReceiptsHeader.GetFMS_CashReceiptsHeader(lCashReceiptsHeaderID, typConnection)
            decTotalDistribAmount = 0
            If typCashReceipt.FolioNo = "" And lFirstTransID = 0 Then 'Check that this Cash Receipt has not Yet Drafted to the Debtor Tran.

                PopulateReceiptLines(typCashReceipt, typConnection)

                ' Example: one line pays 60 to debtor 1 and one line with no debtor pays 30, the
                ' customer is 2, and unallocated cash is 10. Receipt amounts become 60 for debtor
                ' 1 and 40 for debtor 2, and the total of 100 must equal TotalAmount.
                For Each receiptLine As cls_FMS_CashReceiptsLines In typCashReceipt.Details
                    lDebtorID = receiptLine._DebtorID
                    If lDebtorID = 0 Then
                        lDebtorID = typCashReceipt.CustomerID
                    End If
                    typCashReceipt._DebtorReceiptAmount(lDebtorID) += receiptLine.AmountPaid
                    typCashReceipt._DebtorDiscountAmount(lDebtorID) += receiptLine.DiscountAllowed
                    decTotalDistribAmount += receiptLine.AmountPaid
                Next
                typCashReceipt._DebtorReceiptAmount(typCashReceipt.CustomerID) += typCashReceipt.UnAllocatedCash
                typCashReceipt._DebtorDiscountAmount(typCashReceipt.CustomerID) += typCashReceipt.UnAllocatedDiscount
                decTotalDistribAmount += typCashReceipt.UnAllocatedCash

                LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): decTotalDistribAmount = typCashReceipt.TotalAmount: " & (decTotalDistribAmount = typCashReceipt.TotalAmount).ToString())

                ' Example: lines paying 90 plus 10 unallocated post when TotalAmount is 100, and
                ' return True without posting when it is 110.
                If decTotalDistribAmount <> typCashReceipt.TotalAmount Then

                    Return True
                Else
                    LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): BeginTran")
                    typConnection.dbcConnector.BeginTransaction()
                    stbSQL.Clear()
                    ' The IF NOT EXISTS repeats the receipt-transaction check inside the batch. A
                    ' receipt posted between the earlier query and this statement is therefore not
                    ' posted twice.
                    stbSQL.AppendLine("IF NOT EXISTS(SELECT ID FROM FMS_DebtorTransaction WHERE DebtorID = " & typCashReceipt.CustomerID)
                    stbSQL.AppendLine(" AND TransactionTypeID = " & clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt))
                    stbSQL.AppendLine(" AND PaymentReferenceID = " & typCashReceipt.ID & ")")
                    stbSQL.AppendLine("BEGIN")
                    sCashReceiptsHeaderPrefix = clsCashReceipt.GetSQL_UpdateCashReceipt(typCashReceipt, True, typCashReceipt.GLPeriodID, typConnection, True)

                    ' Empty header SQL means neither the header update nor any movements are
                    ' appended inside the block.
                    If sCashReceiptsHeaderPrefix = "" Then
                        blnOKToPopulate = False
                    End If


                    If blnOKToPopulate Then
                        stbSQL.Append(sCashReceiptsHeaderPrefix)


                        ' firstMovement is True only for the first debtor's yearly movement SQL
                        ' and False for every later one.
                        firstMovement = True
                        For Each DebtAccID As Long In typCashReceipt._DebtorReceiptAmount.Keys
                            ' Amounts are negated: a receipt of 100 for a debtor is recorded as a
                            ' -100 unallocated-cash movement for the receipt's period and
                            ' currency, in both the monthly and yearly movements.
                            typMonthlyMovement = clsDebtorMonthlyMovement.GetUpdateMonthlyMovementAmount(DebtAccID, typCashReceipt.GLPeriodID,
                                                    Val(typCashReceipt._DebtorReceiptAmount(DebtAccID)) * -1, eDebtorUpdateMovementTypes.UnallocatedCash, typConnection, typCashReceipt.CurrencyID)
                            typYearlyMovement = clsDebtorYearlyMovement.GetUpdateYearlyMovementAmount(DebtAccID, typCashReceipt.GLPeriodID,
                                                    Val(typCashReceipt._DebtorReceiptAmount(DebtAccID)) * -1, eDebtorUpdateMovementTypes.UnallocatedCash, typConnection, typCashReceipt.CurrencyID)

                            stbSQL.AppendLine(clsDebtorMonthlyMovement.GetSQL_Save_MonthlyMovement(typMonthlyMovement, typConnection))
                            stbSQL.AppendLine(clsDebtorYearlyMovement.GetSQL_Save_YearlyMovement(typYearlyMovement, firstMovement, typConnection))
                            firstMovement = False
                        Next
                    End If
                    stbSQL.AppendLine("END")
                    LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL.ToString: " & stbSQL.ToString.Replace(vbNewLine, " <br/> "))
                    ' The whole batch runs as one statement in the transaction, and it is
                    ' committed only if that statement succeeded.
                    blnCommitOK = typConnection.dbcConnector.ExecTransaction(stbSQL.ToString)
                    If blnCommitOK Then
                        blnCommitOK = typConnection.dbcConnector.CommitTransaction()
                    End If
                    LogData("***** PostProcessCashReceipt (" & Threading.Thread.CurrentThread.ManagedThreadId & "): CommitTran")

                    ' A failed run or commit is rolled back and reported, and False is returned.
                    If blnCommitOK = False Then
                        typConnection.dbcConnector.RollbackTransaction()
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End If
                End If
            End If

            Return blnCommitOK  ' We are ignoring Return Type and returning always True (in the later call) otherwise we will not commit current transaction

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Amends the CashReceiptHeaderID in FMS_DocumentApp
    ''' </summary>
    ''' <param name="typConnection">Connection object</param>
    ''' <param name="typParameter">Parameters</param>
    ''' <param name="lstProcessResults">The results of the sync post</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PostProcessCashReceiptLines(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                       typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                       lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        ' Works like the header version but is keyed by synced line GUIDs, with each line's header
        ' found through the join. Each synced line triggers a call for its header, and the
        ' FirstTransID check and the IF NOT EXISTS guard in PostProcessCashReceipt decide whether
        ' anything is posted. The result is that of the last PostProcessCashReceipt call.
        Dim stbSQL As New StringBuilder
        Dim dtsResults As DataSet
        Dim blnCommitOk = True ' we are ignoring the exit value: returning true must commit current transaction (if started)
        Try

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True

            LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): lstProcessResults.Count: " & lstProcessResults.Count)

            For Each typProcessResult As cls_Sync.SyncResult In lstProcessResults
                'Need to ensure the Postprocessing has been done
                stbSQL.Clear()
                ' DISTINCT collapses the one line's row into a single header ID.
                stbSQL.AppendLine("SELECT DISTINCT FMS_CashReceiptsLines.CashReceiptsHeaderID ")
                stbSQL.AppendLine(", (SELECT TOP 1 DebtorTrans.ID FROM FMS_DebtorTransaction AS DebtorTrans WHERE DebtorID = FMS_CashReceiptsHeader.CustomerID ")
                stbSQL.AppendLine(" AND DebtorTrans.TransactionTypeID = " & clsParamVar.GetID(typConnection, "DEBTOR_TXN_RECORD_TYPE", eDebtorTransactionRecordType.Receipt))
                stbSQL.AppendLine(" AND DebtorTrans.PaymentReferenceID = FMS_CashReceiptsHeader.ID ")
                stbSQL.AppendLine(") AS FirstTransID ")
                stbSQL.AppendLine(" FROM FMS_CashReceiptsLines ")
                stbSQL.AppendLine(" INNER JOIN FMS_CashReceiptsHeader ON FMS_CashReceiptsHeader.ID = FMS_CashReceiptsLines.CashReceiptsHeaderID ")
                stbSQL.AppendLine(" WHERE FMS_CashReceiptsLines.GUID = '" & typProcessResult.GUID.ToString & "'")
                LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): stbSQL " & stbSQL.ToString.Replace(vbNewLine, " <br/> "))
                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case TrueFalseErrorType.Errors
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.TrueValue, TrueFalseErrorType.FalseValue
                        'Data, so continue regardless
                        'Although we have no use for this I prefer to leave this statement in case we need other data from here
                End Select

                LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): dtsResults.Tables(0).Rows: " & dtsResults.Tables(0).Rows.Count)

                For Each drRow As DataRow In dtsResults.Tables(0).Rows
                    LogData("***** PostProcessCashReceiptLines (" & Threading.Thread.CurrentThread.ManagedThreadId & "): Into PostProcessCashReceipt, FirstTransID: " & Val(drRow.Item("FirstTransID").ToString))
                    blnCommitOk = PostProcessCashReceipt(typConnection, drRow.Item("CashReceiptsHeaderID"), Val(drRow.Item("FirstTransID").ToString))
                Next
            Next
            Return blnCommitOk
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Loads the receipt's lines with details of the document each line pays: the latest debtor
    ''' transaction for that document type and reference recorded on or before the receipt date,
    ''' with ties broken by the highest ID. When there is none, DueDate and OriginalDate take the
    ''' server's current date, DebtorID takes the receipt's customer, and the amounts become 0. The
    ''' Details array is replaced with the loaded lines.
    ''' </summary>
    Private Shared Sub PopulateReceiptLines(typCashReceipt As cls_FMS_CashReceiptsHeader, typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim sbSQL As New StringBuilder
            sbSQL.AppendLine(" SELECT FMS_CashReceiptsLines.* ")
            sbSQL.AppendLine(", ISNULL(DebtorTrans.DueDate, GetDate()) AS DueDate ")
            sbSQL.AppendLine(", ISNULL(DebtorTrans.DebtorID, " & typCashReceipt.CustomerID & ") AS DebtorID ")
            sbSQL.AppendLine(", ISNULL(DebtorTrans.OriginalAmount, 0) AS OriginalAmount ")
            sbSQL.AppendLine(", ISNULL(DebtorTrans.OriginalDate, GetDate()) AS OriginalDate ")
            sbSQL.AppendLine(", ISNULL(DebtorTrans.ClosingBalanceAmount, 0) AS OutstandingBalance ")
            sbSQL.AppendLine(" FROM [FMS_CashReceiptsLines] ")
            sbSQL.AppendLine(" OUTER APPLY (SELECT TOP 1 DebtorTrans.DueDate, DebtorTrans.DebtorID, DebtorTrans.ClosingBalanceAmount, DebtorTrans.OriginalAmount, DebtorTrans.OriginalDate ")
            sbSQL.AppendLine("FROM FMS_DebtorTransaction AS DebtorTrans WHERE DebtorTrans.DocumentTypeID = FMS_CashReceiptsLines.DocRefTypeID")
            sbSQL.AppendLine(" AND DebtorTrans.DocumentReferenceID = [FMS_CashReceiptsLines].DocRefID AND RecordDate <= " & typConnection.dbcConnector.Date2SQL(typCashReceipt.ReceiptDate))
            sbSQL.AppendLine(" ORDER BY RecordDate DESC, ID DESC")
            sbSQL.AppendLine(" ) AS DebtorTrans ")
            sbSQL.AppendLine("where CashReceiptsHeaderID  = " & typCashReceipt.ID)

            Dim dtsReceiptLines As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)

            Dim drReceiptLine As DataRow
            Dim typReceiptLine As cls_FMS_CashReceiptsLines
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsReceiptLines)
                Case TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' ReDim with Count - 1 sizes the array exactly, and zero rows give ReDim(-1),
                    ' an empty array.
                    ReDim typCashReceipt.Details(dtsReceiptLines.Tables(0).Rows.Count - 1)
                    For index As Integer = 0 To dtsReceiptLines.Tables(0).Rows.Count - 1
                        drReceiptLine = dtsReceiptLines.Tables(0).Rows.Item(index)
                        typReceiptLine = clsCashReceiptsLines.Populate_FMS_CashReceiptsLines(dtsReceiptLines, typConnection, index)
                        typReceiptLine._DebtorID = drReceiptLine.Item("DebtorID")
                        typReceiptLine._OriginalAmount = drReceiptLine.Item("OriginalAmount")
                        typReceiptLine._OriginalDate = drReceiptLine.Item("OriginalDate")
                        typReceiptLine._DueDate = drReceiptLine.Item("DueDate")
                        typReceiptLine._OpeningBalance = drReceiptLine.Item("OutstandingBalance")
                        ' Closing balance is opening minus paid minus discount: 500 - 450 - 50 =
                        ' 0.
                        typReceiptLine._ClosingBalance = (typReceiptLine._OpeningBalance - typReceiptLine.AmountPaid - typReceiptLine.DiscountAllowed)
                        typCashReceipt.Details(index) = typReceiptLine
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    ''' <summary>
    ''' Runs after debtor journals sync. For each synced journal marked updated, it checks for the
    ''' first debtor transaction. For a journal tied to an invoice, that is one referencing the
    ''' invoice with the invoice document type and paying this journal; otherwise it is one
    ''' referencing the journal with the cash-journal type. Journals without one are set to Entered
    ''' and re-posted through UpdateJournal. A failed re-post makes the result False but the loop
    ''' continues, while a query error returns False at once.
    ''' </summary>
    Public Shared Function PostProcessDebtorJournal(typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                                    typParameter As cls_SyncConfigProcess.SyncConfigProcessParameter,
                                                    lstProcessResults As List(Of cls_Sync.SyncResult)) As Boolean
        Try
            Dim stbSQL As New StringBuilder
            Dim dtsResults As DataSet
            Dim blnCommitOk = True
            Dim typDebtorJournal As cls_FMS_DebtorJournal
            ' One updater instance serves every journal in the run.
            Dim debtJournUpd As New clsDebtorJournalUpdate(typConnection)

            If lstProcessResults Is Nothing OrElse lstProcessResults.Count = 0 Then Return True
            For Each typSyncResult As cls_Sync.SyncResult In lstProcessResults
                stbSQL.Clear()
                stbSQL.AppendLine("SELECT FMS_DebtorJournal.* ")
                stbSQL.AppendLine(", (SELECT TOP 1 ID FROM FMS_DebtorTransaction AS DebtorTrans WHERE ")
                stbSQL.AppendLine("(FMS_DebtorJournal.InvoiceID > 0 AND DebtorTrans.DocumentReferenceID = FMS_DebtorJournal.InvoiceID AND DebtorTrans.PaymentReferenceID = FMS_DebtorJournal.ID")
                stbSQL.AppendLine(" AND DebtorTrans.DocumentTypeID = " & clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.Debtor_Invoice) & ")")
                stbSQL.AppendLine(" OR (FMS_DebtorJournal.InvoiceID = 0 AND DebtorTrans.DocumentReferenceID = FMS_DebtorJournal.ID ")
                stbSQL.AppendLine(" AND DebtorTrans.DocumentTypeID = " & clsParamVar.GetID(typConnection, "DOCUMENT_REF_TYPE", eDocumentReferenceType.CashJournal) & ")")
                stbSQL.AppendLine(") AS FirstTransID ")
                stbSQL.AppendLine("FROM FMS_DebtorJournal ")
                stbSQL.AppendLine(" WHERE FMS_DebtorJournal.JournalUpdated = " & YesNoType.Yes)
                stbSQL.AppendLine(" AND FMS_DebtorJournal.GUID = '" & typSyncResult.GUID.ToString & "'")
                dtsResults = typConnection.dbcConnector.GetDataSet(stbSQL.ToString)
                ' Only Errors is handled; no rows simply gives zero loop iterations.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResults)
                    Case TrueFalseErrorType.Errors
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                End Select

                For row As Integer = 0 To dtsResults.Tables(0).Rows.Count - 1
                    'Need to ensure the Postprocessing has been done
                    If Val(dtsResults.Tables(0).Rows(row).Item("FirstTransID").ToString) = 0 Then
                        ' A NULL FirstTransID becomes 0 through Val, which marks the journal as
                        ' not yet posted.
                        typDebtorJournal = clsDebtorJournal.Populate_FMS_DebtorJournal(dtsResults, typConnection, row)
                        typDebtorJournal.StatusID = clsParamVar.GetID(typConnection, "JOURNAL_STATUS", eJournalStatus.Entered)
                        If debtJournUpd.UpdateJournal(typDebtorJournal.ID, False, typDebtorJournal, False) = False Then
                            blnCommitOk = False
                        End If
                    End If
                Next
            Next

            Return blnCommitOk
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Maps one row of a query that includes UpdateDateTimeOffset and the last-sync columns. iRow
    ''' defaults to Nothing, which is 0 for Int32, so the first row is used. Dates go through
    ''' DateTimeOffset.Parse, so a NULL date throws and the partly filled object is returned. An
    ''' empty or failed DataSet gives a new blank object.
    ''' </summary>
    Public Shared Function Populate_SyncConfig(dsDataset As DataSet, typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal iRow As Int32 = Nothing) As cls_SyncConfig
        Populate_SyncConfig = New cls_SyncConfig
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.Errors
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.TrueValue
                    'No data to populate
                Case TrueFalseErrorType.FalseValue
                    ' An iRow past the last row throws, and the catch leaves the object blank.
                    With dsDataset.Tables(0).Rows(iRow)
                        Populate_SyncConfig.ID = .Item("ID")
                        Populate_SyncConfig.FullClassName = .Item("ClassName").ToString
                        Populate_SyncConfig.SyncDirectionParamID = .Item("SyncDirectionParamID")
                        Populate_SyncConfig.SyncRequestDateTime = DateTimeOffset.Parse(.Item("SyncRequestDateTime"))
                        Populate_SyncConfig.LastUpdated = DateTimeOffset.Parse(.Item("LastUpdated"))
                        Populate_SyncConfig.LastGetSyncDateTime = DateTimeOffset.Parse(.Item("LastGetSyncDateTime"))
                        Populate_SyncConfig.LastGetSyncGUID = If(IsDBNull(.Item("LastGetSyncGUID")), Guid.Empty, Guid.Parse(.Item("LastGetSyncGUID").ToString))
                        Populate_SyncConfig.LastPostSyncDateTime = DateTimeOffset.Parse(.Item("LastPostSyncDateTime"))
                        Populate_SyncConfig.LastPostSyncGUID = If(IsDBNull(.Item("LastPostSyncGUID")), Guid.Empty, Guid.Parse(.Item("LastPostSyncGUID").ToString))
                        Populate_SyncConfig.LastPostSyncID = If(IsDBNull(.Item("LastPostSyncID")), 0, .Item("LastPostSyncID"))
                        Populate_SyncConfig.LastGetSyncID = If(IsDBNull(.Item("LastGetSyncID")), 0, .Item("LastGetSyncID"))
                        Populate_SyncConfig.Active = .Item("Active")
                        Populate_SyncConfig.GUID = If(IsDBNull(.Item("GUID")), Guid.Empty, Guid.Parse(.Item("GUID").ToString))
                        Populate_SyncConfig.ChunkSizeGET = .Item("ChunkSizeGET")
                        Populate_SyncConfig.ChunkSizePOST = .Item("ChunkSizePOST")
                        Populate_SyncConfig.WarehouseId = .Item("WarehouseId")
                        Populate_SyncConfig.UpdateDateTimeOffset = DateTimeOffset.Parse(.Item("UpdateDateTimeOffset"))
                        Populate_SyncConfig.SyncInterval = .Item("SyncInterval")
                        Populate_SyncConfig.SyncStatus = .Item("SyncStatus")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#Region " -< THE FOLLOWING FUNCTIONS ARE ALL FOR INTERNAL USE ONLY >- "

    ' " -< Check if class exists >- "
    Private Shared Function ClassExists(assemblyName As String, className As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        ' True when an already loaded assembly with simple name assemblyName contains a type whose
        ' FullName is exactly className; both tests are case-sensitive. The simple name is the
        ' part of the assembly's FullName before the first comma. Assemblies not yet loaded are
        ' never examined. If GetTypes throws for an assembly that cannot load all its types, the
        ' catch reports it and False is returned.
        Dim blnResult As Boolean = False
        Try
            For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies
                If asm.FullName.Split(","c)(0) = assemblyName Then
                    For Each t As Type In asm.GetTypes
                        If t.FullName = className Then
                            Return True
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Add the dependants to the sync config
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="syncConfigList">List</param>
    ''' <remarks></remarks>
    Private Shared Sub AddDependants(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfigList As List(Of cls_SyncConfig))
        ' Runs class-level, then param, then two-part-key linking, all appending to
        ' SyncConfigDependantClasses. ValidateSyncConfig and PrintTree later follow these links.
        Try
            ' Get the class level Depndant classes
            GetClassDependants(typConnection, syncConfigList)
            ' Get the Param level dependancies
            GetParamDependants(typConnection, syncConfigList)
            ' Get the 2 Part keys
            Get2PartKeys(typConnection, syncConfigList)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Return a list of Class level dependants
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="syncConfigList">List to add dependants</param>
    ''' <remarks></remarks>
    Private Shared Sub GetClassDependants(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfigList As List(Of cls_SyncConfig))
        ' Links each config to the configs it depends on. Class-level names come from the Table
        ' attribute's ClassLevelDependants, split on ";", matched case-insensitively on
        ' FullClassName and added once each. At field level, each Sync field naming a
        ' DependantClass other than its own class records that name on the field. The named config
        ' is linked when it is in the list, or, for UseParentFilter fields, when the database
        ' holds one for the same warehouse.
        Try
            'Look for class-level dependancies
            For Each sClassConfig As cls_SyncConfig In syncConfigList.ToList
                'Check if the config has Configured Class Level Dependants
                If sClassConfig.SyncConfigClassAttributes IsNot Nothing AndAlso sClassConfig.SyncConfigClassAttributes.ClassLevelDependants <> String.Empty AndAlso sClassConfig.SyncConfigClassAttributes.ClassLevelDependants IsNot Nothing Then
                    ' Example: "cls_A;cls_B" gives two names, and each is looked up in the list.
                    Dim classLevelDependants As List(Of String) = sClassConfig.SyncConfigClassAttributes.ClassLevelDependants.Split(";").ToList
                    If classLevelDependants.Count > 0 Then
                        For Each classLevelDependant As String In classLevelDependants
                            Dim dependantConfig As cls_SyncConfig = syncConfigList.Where(Function(a) a.FullClassName.ToUpper = classLevelDependant.ToUpper).FirstOrDefault
                            If dependantConfig IsNot Nothing Then
                                'Check if the class config has already been added as a dependant
                                Dim dependantClass As cls_SyncConfig = sClassConfig.SyncConfigDependantClasses.Where(Function(a) a.FullClassName.ToUpper = classLevelDependant.ToUpper).FirstOrDefault
                                ' A dependant already linked under the same name is not added
                                ' twice.
                                If dependantClass Is Nothing Then
                                    sClassConfig.SyncConfigDependantClasses.Add(dependantConfig)
                                End If
                            End If
                        Next
                    End If
                End If
                ' Check the field level dependants
                For Each classField As cls_Sync.ClassField In sClassConfig.SyncConfigClassFields
                    If classField.FieldAttributes.DependantClass <> String.Empty Then
                        ' A field pointing at its own class records no dependency.
                        If sClassConfig.FullClassName.ToUpper <> classField.FieldAttributes.DependantClass.ToUpper Then
                            Dim fieldDependantClass As String = classField.FieldAttributes.DependantClass
                            If classField.FieldAttributes.Sync = True Then
                                ' The name is recorded on the field even when no config for it is
                                ' found.
                                classField.DependantClasses.Add(New cls_Sync.DependantClass With {.Name = fieldDependantClass})
                                Dim dependantConfig As cls_SyncConfig = syncConfigList.Where(Function(a) a.FullClassName.ToUpper = classField.FieldAttributes.DependantClass.ToUpper).FirstOrDefault
                                If dependantConfig Is Nothing Then
                                    ' Try getting it from the DB
                                    If classField.FieldAttributes.UseParentFilter = True Then

                                        ' The fallback takes the first config of that class for
                                        ' the parent's warehouse and loads it through
                                        ' GetSyncConfig, which builds it with its own dependants
                                        ' and validation. The loaded object is linked to the
                                        ' parent but not added to syncConfigList.
                                        Dim sSQL As String = "SELECT TOP 1 GUID FROM SyncConfig WHERE Classname = " & typConnection.dbcConnector.Str2SQL(classField.FieldAttributes.DependantClass) & " AND WarehouseID = " & sClassConfig.WarehouseId
                                        Dim dtsResults As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                                        If typConnection.dbcConnector.DatasetIsEmpty(dtsResults) = TrueFalseErrorType.FalseValue Then
                                            dependantConfig = clsSyncConfig.GetSyncConfig(typConnection, dtsResults.Tables(0).Rows(0).Item("GUID").ToString)
                                        End If
                                    End If
                                End If
                                If dependantConfig IsNot Nothing Then
                                    'Check if the class config has already been added as a dependant
                                    Dim dependantClass As cls_SyncConfig = sClassConfig.SyncConfigDependantClasses.Where(Function(a) a.FullClassName.ToUpper = classField.FieldAttributes.DependantClass.ToUpper).FirstOrDefault
                                    If dependantClass Is Nothing Then
                                        sClassConfig.SyncConfigDependantClasses.Add(dependantConfig)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Get the Param level Dependants
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="syncConfigList">List</param>
    ''' <remarks></remarks>
    Private Shared Sub GetParamDependants(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfigList As List(Of cls_SyncConfig))
        ' For each ParamClass config, finds its param name by upper-casing FullClassName and
        ' removing "PARAM.". It then reads that param's foreign keys from the tables returned by
        ' clsSync.GetParamReferenceData. Each foreign-key row names a FieldCounter, and field
        ' NumField<counter> gets a dependant. That dependant is "Param.<TableName>" when
        ' RefParamId is not 0, and otherwise the config whose Table attribute Name equals
        ' TableName. Example: "Param.Colour" filters on ParamName = 'COLOUR', and a row with
        ' FieldCounter 3, RefParamId 0 and TableName "Product" makes NumField3 depend on the
        ' config whose table is PRODUCT.
        Try
            ' Get the param level dependants
            Dim typSyncClass As New clsSync
            Dim dtsParamDetails As DataSet = typSyncClass.GetParamReferenceData(typConnection)
            Dim dtParamDescHeader As DataTable = dtsParamDetails.Tables("ParamDescHeader")
            Dim dtParamForeignKeys As DataTable = dtsParamDetails.Tables("ParamForeignKeys")

            Dim paramConfigList As List(Of cls_SyncConfig) = syncConfigList.Where(Function(a) a.SyncConfigType = SyncConfigType.ParamClass).ToList
            For Each paramConfig As cls_SyncConfig In paramConfigList.ToList
                Dim dvHeader As New DataView(dtParamDescHeader)
                ' DataView RowFilter comparisons ignore case by default, so the upper-cased name
                ' still matches the stored names.
                dvHeader.RowFilter = "ParamName = " & "'" & paramConfig.FullClassName.ToUpper.Replace("Param.".ToUpper, "") & "'"
                If dvHeader.Count > 0 Then
                    Dim dvParamDetails As New DataView(dtParamForeignKeys)
                    dvParamDetails.RowFilter = "ParamName = " & "'" & paramConfig.FullClassName.ToUpper.Replace("Param.".ToUpper, "") & "'"
                    If dvParamDetails.Count > 0 Then
                        For Each rowParamDetails As DataRowView In dvParamDetails
                            Dim sDependantParamClassName As String = "Param." & rowParamDetails.Row("paramName").ToString
                            Dim sFieldName As String = String.Empty
                            Dim sDependantClassName As String = String.Empty
                            Dim typDependantClass As cls_SyncConfig
                            Dim sNumField As String
                            Dim sFieldCounter As String = rowParamDetails.Row("FieldCounter").ToString
                            Dim dependantClassField As cls_Sync.ClassField
                            Dim dependantConfig As cls_SyncConfig

                            ' A non-zero RefParamId means the key points at another param, which
                            ' is named as a Param class.
                            If CLng(rowParamDetails.Row("RefParamId")) <> 0 Then
                                sDependantClassName = "Param." & rowParamDetails.Row("TableName").ToString
                            Else
                                typDependantClass = syncConfigList.Where(Function(a) a.SyncConfigClassAttributes IsNot Nothing AndAlso a.SyncConfigClassAttributes.Name.ToUpper = rowParamDetails.Row("TableName").ToUpper).FirstOrDefault
                                If typDependantClass IsNot Nothing Then
                                    sDependantClassName = typDependantClass.FullClassName
                                Else
                                    ' With no matching config, the literal assigned here becomes
                                    ' the dependant name, so the field still gets an entry.
                                    sDependantClassName = "cls_???????????????????"
                                End If
                            End If

                            sNumField = "NumField" & rowParamDetails.Row("FieldCounter").ToString
                            dependantClassField = paramConfig.SyncConfigClassFields.Where(Function(x) x.Name.ToUpper = sNumField.ToUpper).FirstOrDefault
                            'Add the dependancy to the paramConfig
                            If paramConfig.FullClassName.ToUpper <> sDependantClassName.ToUpper Then
                                ' Self-references are skipped; any other name is recorded on the
                                ' field, and the matching config, if one exists, is linked.
                                dependantClassField.DependantClasses.Add(New cls_Sync.DependantClass With {.Name = sDependantClassName})
                                dependantConfig = syncConfigList.Where(Function(a) a.FullClassName.ToUpper = sDependantClassName.ToUpper).FirstOrDefault
                                If dependantConfig IsNot Nothing Then
                                    paramConfig.SyncConfigDependantClasses.Add(dependantConfig)
                                End If
                            End If
                        Next
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Get 2 part keys
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="syncConfigList">List</param>
    ''' <remarks></remarks>
    Private Shared Sub Get2PartKeys(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfigList As List(Of cls_SyncConfig))
        ' Adds dependencies through two-part lookup keys. For each field with a LookupTableName,
        ' it searches Param for rows of that lookup param whose key column holds a value present
        ' in the config's own table. It follows each such row's reference column to another Param
        ' row and takes that row's Description as a table name. Each table name is recorded on the
        ' field; a config with that TableName is marked IsLookupDependancy and linked. When no
        ' rows are found, "Param" is recorded instead.
        Try
            ' Get the 2-part-key dependants
            For Each syncClassConfig As cls_SyncConfig In syncConfigList.ToList

                Dim lstdependantFields As List(Of cls_Sync.ClassField) = syncClassConfig.SyncConfigClassFields.Where(Function(p) p.FieldAttributes.LookupTableName <> String.Empty).ToList()
                For Each dependantField As cls_Sync.ClassField In lstdependantFields
                    Dim stbLookupTableDependants As New StringBuilder
                    Dim sLookupReferenceTableFieldName As String = dependantField.FieldAttributes.LookupReferenceTableFieldName
                    ' The text after the first "." is used, so "Param.Colour" gives "Colour". A
                    ' name without a dot throws, and the catch ends the whole pass.
                    Dim sLookupTableName As String = dependantField.FieldAttributes.LookupTableName.Split(".")(1)
                    Dim sLookupTableFieldName As String = dependantField.FieldAttributes.LookupTableFieldName
                    Dim sFieldName As String = dependantField.Name
                    Dim sTableName As String = syncClassConfig.TableName
                    stbLookupTableDependants.AppendLine("SELECT DISTINCT ")
                    stbLookupTableDependants.AppendLine(" r2.ID,")
                    stbLookupTableDependants.AppendLine(" r2.Description AS TableName")
                    stbLookupTableDependants.AppendLine(" FROM")
                    stbLookupTableDependants.AppendLine(" Param AS r1")
                    stbLookupTableDependants.AppendLine(" INNER JOIN Param AS r2")
                    ' Column names from the field attributes are placed into the SQL as written.
                    stbLookupTableDependants.AppendLine(" ON r1." & sLookupReferenceTableFieldName & " = r2.ID")
                    stbLookupTableDependants.AppendLine(" WHERE r1.Param = '" & sLookupTableName & "'")
                    stbLookupTableDependants.AppendLine(" AND r1." & sLookupTableFieldName)
                    stbLookupTableDependants.AppendLine(" IN")
                    stbLookupTableDependants.AppendLine(" (")
                    stbLookupTableDependants.AppendLine(" SELECT DISTINCT")
                    stbLookupTableDependants.AppendLine(" " & sFieldName)
                    ' The inner query reads the synced table itself, so only lookup values
                    ' actually used in its column create dependencies. If the column holds only
                    ' values 2 and 5, for example, r1 rows for other values are ignored.
                    stbLookupTableDependants.AppendLine(" FROM " & sTableName)
                    stbLookupTableDependants.AppendLine(" )")
                    Dim sLookupTableDependants As String = stbLookupTableDependants.ToString

                    Dim dtLookupTableDependants As DataTable = typConnection.dbcConnector.GetDataTable(sLookupTableDependants)
                    For Each drDependantRow As DataRow In dtLookupTableDependants.Rows
                        Dim dependantClassName As String = String.Empty
                        dependantClassName = drDependantRow.Item("TableName").ToString
                        dependantField.DependantClasses.Add(New cls_Sync.DependantClass With {.Name = dependantClassName})
                        ' Configs are matched by TableName here, not by class name.
                        Dim dependantConfig As cls_SyncConfig = syncConfigList.Where(Function(a) a.TableName.ToUpper = dependantClassName.ToUpper).FirstOrDefault
                        If dependantConfig IsNot Nothing Then
                            dependantConfig.IsLookupDependancy = True
                            syncClassConfig.SyncConfigDependantClasses.Add(dependantConfig)
                        End If
                    Next
                    ' A lookup with no matches is recorded as depending on "Param" itself.
                    If dtLookupTableDependants IsNot Nothing AndAlso dtLookupTableDependants.Rows.Count = 0 Then
                        dependantField.DependantClasses.Add(New cls_Sync.DependantClass With {.Name = "Param"})
                    End If
                Next
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Validate the sync config
    ''' </summary>
    ''' <param name="typConnection">Connection Object</param>
    ''' <param name="syncConfigList">List</param>
    ''' <remarks></remarks>
    Private Shared Sub ValidateSyncConfig(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfigList As List(Of cls_SyncConfig))
        ' Attaches validation errors in two stages. The first loop checks each config on its own.
        ' It covers duplicate class and warehouse, zero direction or interval, a missing or
        ' wrongly based class object, and a missing or incomplete Table attribute. It also covers
        ' class-level dependants that are absent, inactive or in error, no sync fields, and, for
        ' SyncClass, columns missing from the table. The second stage resolves field dependencies
        ' pass by pass, and configs still unresolved when a pass makes no progress are reported as
        ' circular references.
        Try
            Dim sErrorMessage As String
            Dim lConfigCount As Integer = 0
            ' Validations for dependancy issues
            Dim blnPrintClassDependantError As Boolean = CheckIsSyncByID(typConnection) ' This is temporary to keep the error messages clean (<- A dirty hack <-)
            sErrorMessage = String.Empty
            ' General Validation
            For Each classConfig As cls_SyncConfig In syncConfigList
                ' Check for duplicates
                Dim lstDuplicates As List(Of cls_SyncConfig) = syncConfigList.Where(Function(a) a.FullClassName.ToUpper = classConfig.FullClassName.ToUpper And a.WarehouseId = classConfig.WarehouseId).ToList
                If lstDuplicates.Count > 1 Then
                    classConfig.AddError(New cls_Sync.ClassFieldError With {
                                                                    .Message = "SyncConfig : " & classConfig.ClassName & " and WarehouseId : " & classConfig.WarehouseId.ToString & " is duplicated",
                                                                    .ErrorType = ErrorType.UniqueIndex
                                                                    }, False)
                End If
                ' Validate the sync direction
                If classConfig.SyncDirectionParamID = 0 Then
                    sErrorMessage = "Sync Direction is set to zero"
                    classConfig.AddError(New cls_Sync.ClassFieldError With {
                            .Message = sErrorMessage,
                            .ErrorType = ErrorType.UniqueIndex
                            }, False)
                End If
                ' Validate the sync interval
                If classConfig.SyncInterval = 0 Then
                    sErrorMessage = "Sync Interval cannot be zero"
                    classConfig.AddError(New cls_Sync.ClassFieldError With {
                            .Message = sErrorMessage,
                            .ErrorType = ErrorType.UniqueIndex
                            }, False)
                End If

                ' Validate the sync config object
                If classConfig.SyncConfigObject Is Nothing Then
                    sErrorMessage = "Class could not be instantiated"
                    classConfig.AddError(New cls_Sync.ClassFieldError With {
                                         .Message = sErrorMessage,
                                         .ErrorType = ErrorType.UniqueIndex
                                         }, False)
                Else
                    ' Check if the class inherits from param or sync classes
                    Dim typBaseClass As Type = classConfig.SyncConfigObject.GetType
                    ' SyncClass configs must derive from cls_Sync and ParamClass configs from
                    ' cls_Param. IsSubclassOf is False for the base class itself, so an instance
                    ' of exactly cls_Sync fails this test.
                    If classConfig.SyncConfigType = SyncConfigType.SyncClass Then
                        If Not typBaseClass.IsSubclassOf(GetType(cls_Sync)) Then
                            sErrorMessage = "Class does not inherit cls_Sync"
                            classConfig.AddError(New cls_Sync.ClassFieldError With {
                                                 .Message = sErrorMessage,
                                                 .ErrorType = ErrorType.UniqueIndex
                                                 }, False)
                        End If
                    ElseIf classConfig.SyncConfigType = SyncConfigType.ParamClass Then ' For the moment lets only except syncing paramClasses from cls_Param
                        If Not typBaseClass.IsSubclassOf(GetType(cls_Param)) Then
                            sErrorMessage = "Class does not inherit cls_Param"
                            classConfig.AddError(New cls_Sync.ClassFieldError With {
                                                 .Message = sErrorMessage,
                                                 .ErrorType = ErrorType.UniqueIndex
                                                 }, False)
                        End If
                    End If
                End If
                ' Validate the class level attributes
                If classConfig.SyncConfigClassAttributes IsNot Nothing Then
                    If classConfig.SyncConfigClassAttributes.Name = String.Empty Then
                        sErrorMessage = "cls_Sync.Table Table property is blank"
                        classConfig.AddError(New cls_Sync.ClassFieldError With {
                            .Message = sErrorMessage,
                            .ErrorType = ErrorType.UniqueIndex
                            }, False)
                    End If
                    If classConfig.SyncConfigClassAttributes.SyncType = String.Empty Then
                        sErrorMessage = "cls_Sync.Table SyncType property is blank"
                        classConfig.AddError(New cls_Sync.ClassFieldError With {
                            .Message = sErrorMessage,
                            .ErrorType = ErrorType.UniqueIndex
                            }, False)
                    End If
                    ' Validate the class level dependancies are in the sync list
                    If classConfig.SyncConfigClassAttributes.ClassLevelDependants <> String.Empty AndAlso classConfig.SyncConfigClassAttributes.ClassLevelDependants IsNot Nothing Then
                        Dim classLevelDependants As List(Of String) = classConfig.SyncConfigClassAttributes.ClassLevelDependants.Split(";").ToList
                        If classLevelDependants.Count > 0 Then
                            For Each classLevelDependant As String In classLevelDependants
                                Dim dependantConfig As cls_SyncConfig = syncConfigList.Where(Function(a) a.FullClassName.ToUpper = classLevelDependant.ToUpper).FirstOrDefault
                                If dependantConfig Is Nothing Then
                                    ' In sync-by-ID mode a dependant missing from the list is not
                                    ' reported.
                                    If Not blnPrintClassDependantError Then
                                        sErrorMessage = "Class Level Dependant class" & classLevelDependant & " is not in the sync list"
                                        classConfig.AddError(New cls_Sync.ClassFieldError With {
                                            .Message = sErrorMessage,
                                            .ErrorType = ErrorType.UniqueIndex
                                            }, False)
                                    End If
                                Else
                                    If Not dependantConfig.Active And Not blnPrintClassDependantError Then
                                        sErrorMessage = "Class Level Dependant class " & classLevelDependant & " is not active"
                                        classConfig.AddError(New cls_Sync.ClassFieldError With {
                                            .Message = sErrorMessage,
                                            .ErrorType = ErrorType.UniqueIndex
                                            }, False)
                                    End If
                                    ' "Has errors" sees only errors already attached. A dependant
                                    ' that comes later in this loop has not yet received its own
                                    ' first-loop errors. A class listing itself is not reported.
                                    If dependantConfig.SyncConfigErrorCount > 0 Then
                                        sErrorMessage = "Class Level Dependant class " & classLevelDependant & " has errors"
                                        If classConfig.FullClassName.ToUpper <> classLevelDependant.ToUpper Then
                                            classConfig.AddError(New cls_Sync.ClassFieldError With {
                                                .Message = sErrorMessage,
                                                .ErrorType = ErrorType.UniqueIndex
                                                }, False)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    End If
                Else
                    ' Without a Table attribute, no class-level checks run, and the config is
                    ' reported instead.
                    sErrorMessage = "Class does not have cls_Sync.Table attribute"
                    classConfig.AddError(New cls_Sync.ClassFieldError With {
                        .Message = sErrorMessage,
                        .ErrorType = ErrorType.UniqueIndex
                        }, False)
                End If
                ' Validations for the class fields on the server side
                If classConfig.SyncConfigClassFields.Count = 0 Then
                    sErrorMessage = "There are no fields or properties defined for syncing"
                    classConfig.AddError(New cls_Sync.ClassFieldError With {
                        .Message = sErrorMessage,
                        .ErrorType = ErrorType.UniqueIndex
                        }, False)
                End If
                ' Make sure that columns on the class are also on the Table
                If classConfig.SyncConfigType = SyncConfigType.SyncClass Then
                    Dim SyncClass As New clsSync
                    ' CheckSQLColumnsExists compares the class's sync columns with the table, and
                    ' its message is added only once.
                    Dim typResults As LANTAVIA.Entities.cls_Sync.SyncResult = SyncClass.CheckSQLColumnsExists(typConnection, classConfig)
                    If Not typResults.IsSuccessful Then
                        If classConfig.SyncConfigErrors.Where(Function(d) d.Message.ToUpper = typResults.Message.ToUpper).FirstOrDefault() Is Nothing Then 'This here is so that we don't repeat the same error
                            classConfig.AddError(New cls_Sync.ClassFieldError With {
                                .Message = typResults.Message,
                                .ErrorType = ErrorType.UniqueIndex
                                }, False)
                        End If
                    End If
                End If
            Next
            'Check for circular dependancies.
            Dim sConfigList As List(Of cls_SyncConfig) = syncConfigList.Where(Function(d) d.ValidationCompleted = False).OrderBy(Function(o) o.FullClassName).ToList
            ' Pending configs are processed in class-name order. A config is ready when none of
            ' its pending dependants, other than itself, is named by a validated field's
            ' DependantClass; dependants reached only through class-level or lookup links do not
            ' hold it back. A ready config gets its field-dependency errors and is marked
            ' ValidationCompleted at once, so configs later in the same pass can rely on it.
            ' Example: A has no dependants, B field-depends on A and C on B, so one pass completes
            ' A, B and C in order.
            Dim iListCount As Integer = sConfigList.Count
            While iListCount > 0
                For Each syncConfig As cls_SyncConfig In sConfigList
                    ' VALIDATIONS ITERATIONS
                    Dim is2PartKey As Boolean = False

                    ' Check if all dependant classes are valid
                    Dim listOfDependancies As List(Of cls_SyncConfig) = syncConfig.SyncConfigDependantClasses.Where(Function(d) d.ValidationCompleted = False And d.FullClassName.ToUpper <> syncConfig.FullClassName.ToUpper).ToList
                    ' No pending dependants means the config can be validated in this pass.
                    If listOfDependancies.Count = 0 Then
                        is2PartKey = True
                    Else
                        is2PartKey = True
                        ' Test to see if this is a 2-part key
                        For Each dependantClass As cls_SyncConfig In listOfDependancies
                            ' Is it in the field list?
                            If syncConfig.SyncConfigClassFields.Where(Function(f) f.FieldAttributes.IgnoreValidation = False And f.FieldAttributes.DependantClass.ToUpper = dependantClass.FullClassName.ToUpper).ToList.Count > 0 Then
                                ' A field link to a still-pending dependant makes this config wait
                                ' for a later pass.
                                is2PartKey = False
                                Exit For
                            End If
                        Next
                    End If

                    If is2PartKey = True Then
                        ' Check the class level deps
                        For Each classField As cls_Sync.ClassField In syncConfig.SyncConfigClassFields
                            ' Only Sync fields that are not marked IgnoreValidation are checked.
                            If classField.FieldAttributes.Sync = True And classField.FieldAttributes.IgnoreValidation = False Then
                                Dim sDependantClass As String = classField.FieldAttributes.DependantClass
                                If sDependantClass <> String.Empty Then

                                    ' The dependant is searched in the whole list, completed
                                    ' configs included.
                                    Dim configDependantClass As cls_SyncConfig = syncConfigList.Where(Function(d) d.FullClassName.ToUpper = sDependantClass.ToUpper).FirstOrDefault

                                    If configDependantClass Is Nothing Then
                                        If Not blnPrintClassDependantError Then
                                            sErrorMessage = "Dependant class " & sDependantClass & " in not in the sync list"
                                            ' The "not in the sync list" message is added to a
                                            ' field only once.
                                            If classField.ClassFieldErrors.Where(Function(d) d.Message.ToUpper = sErrorMessage.ToUpper).FirstOrDefault Is Nothing Then
                                                classField.ClassFieldErrors.Add(New cls_Sync.ClassFieldError With {
                                                                                .Message = sErrorMessage
                                                                                })
                                                syncConfig.AddError(New cls_Sync.ClassFieldError With {
                                                    .Message = sErrorMessage,
                                                    .ErrorType = ErrorType.UniqueIndex
                                                    }, False)
                                            End If
                                        End If
                                    Else
                                        If Not configDependantClass.Active Then
                                            If Not blnPrintClassDependantError Then
                                                sErrorMessage = "Dependant class " & sDependantClass & " is not active"
                                                classField.ClassFieldErrors.Add(New cls_Sync.ClassFieldError With {.Message = sErrorMessage})
                                                syncConfig.AddError(New cls_Sync.ClassFieldError With {
                                                    .Message = sErrorMessage,
                                                    .ErrorType = ErrorType.UniqueIndex
                                                    }, False)
                                            End If
                                        End If

                                        ' Check if the dependant classes are OK
                                        If configDependantClass.SyncConfigErrorCount > 0 Then
                                            sErrorMessage = "Dependant class " & sDependantClass & " has errors"
                                            classField.ClassFieldErrors.Add(New cls_Sync.ClassFieldError With {
                                                .Message = sErrorMessage,
                                                .ErrorType = ErrorType.UniqueIndex
                                                })
                                            ' dont show an error for own class
                                            If syncConfig.FullClassName.ToUpper <> sDependantClass.ToUpper Then
                                                syncConfig.AddError(New cls_Sync.ClassFieldError With {
                                                    .Message = sErrorMessage,
                                                    .ErrorType = ErrorType.UniqueIndex
                                                    }, False)
                                            End If
                                        End If

                                    End If
                                End If
                            End If
                        Next

                        ' Marking completion here lets configs that depend on this one become
                        ' ready later in the same pass.
                        syncConfig.ValidationCompleted = True
                    End If
                Next
                ' Only configs still pending go into the next pass.
                sConfigList = sConfigList.Where(Function(d) d.ValidationCompleted = False).ToList
                iListCount = sConfigList.Count
                ' lConfigCount holds the previous pass's pending count, which is 0 before the
                ' first pass. A pass that leaves the count unchanged ends the loop and marks every
                ' remaining config. Example: A and B field-depend on each other. Pass 1 leaves 2
                ' pending against a previous 0, pass 2 still leaves 2, so both get "Circular
                ' references  A, B" with the trailing comma removed. When nothing is pending the
                ' block marks no config.
                If lConfigCount = iListCount Then
                    sErrorMessage = "Circular references "
                    For Each config As cls_SyncConfig In sConfigList
                        sErrorMessage = sErrorMessage & " " & config.ClassName & ","
                    Next
                    sErrorMessage = sErrorMessage.Remove(sErrorMessage.Length - 1, 1)
                    For Each config As cls_SyncConfig In sConfigList
                        config.AddError(New cls_Sync.ClassFieldError With {
                            .Message = sErrorMessage,
                            .ErrorType = ErrorType.UniqueIndex
                            }, False)
                    Next
                    Exit While
                End If
                lConfigCount = iListCount
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Appends a text tree of a config and its dependants to _treeString, one "+- ClassName" line
    ''' per node. Children are drawn with the indent extended by "|  " when more siblings follow and
    ''' by "   " for the last child. Example from A with children B (whose child is C) and D,
    ''' starting with indent "" and last True: "+- A", "   +- B", "   |  +- C", "   +- D". Meeting
    ''' an already recorded Parent:Child pair prints it with "( Circular Reference )" and stops
    ''' drawing that node's remaining children.
    ''' </summary>
    Private Shared Sub PrintTree(typConnection As LANTAVIA.Interfaces.IConnectionVars, syncConfig As cls_SyncConfig, indent As String, last As Boolean)
        Try
            ' Recursively print the tree
            _treeString &= indent & "+- " & syncConfig.ClassName & vbNewLine
            indent &= If(last, "   ", "|  ")

            For i As Integer = 0 To syncConfig.SyncConfigDependantClasses.Count - 1
                Dim child As cls_SyncConfig = syncConfig.SyncConfigDependantClasses(i)
                Dim sClassLevelKey As String = syncConfig.FullClassName & ":" & child.FullClassName
                ' Keys use FullClassName while lines show ClassName. Pairs persist in the shared
                ' dictionary, so a pair reached again by another path, in this run or an earlier
                ' one, is also shown as circular.
                If _syncConfigClassCollection.ContainsKey(sClassLevelKey) Then
                    _treeString &= indent & "+- " & child.ClassName & " ( Circular Reference )" & vbNewLine
                    Exit Sub
                End If
                ' The pair is recorded before recursing, so a cycle leading back to it is caught
                ' further down.
                _syncConfigClassCollection.Add(sClassLevelKey, syncConfig)
                PrintTree(typConnection, child, indent, i = syncConfig.SyncConfigDependantClasses.Count - 1)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
