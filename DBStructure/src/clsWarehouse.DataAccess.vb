Imports AdvancedTextBox
Imports System.Data.SqlClient
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
''' <summary>
''' All members are Shared except GetDetails, which is an instance method because VB requires
''' interface implementations to be instance members; every other operation is called on the class
''' itself.
''' </summary>
Public Class clsWarehouse
    Implements AdvancedTextBox.IGetDetails
    ''' <summary>
    ''' WAREHOUSE default values, created on first use by GetOrderNumberPrefix_IfUsed or
    ''' GetOrderNumberPrefixForUser_IfUsed from whichever connection arrives first, then reused by
    ''' both for every later call; nothing in this class resets it.
    ''' </summary>
    Private Shared _typWarehouseDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Maps a parent warehouse ID to the IDs of its active direct children, filled lazily by
    ''' WarehouseGenerateWhere through IncludeChildWarehouseRecords. ConcurrentDictionary lets
    ''' several threads call GetOrAdd at once, though the factory may run more than once for the
    ''' same key before one result is kept. No member removes or refreshes entries, so children
    ''' added or deactivated later are not reflected while the process runs, and an empty list is
    ''' cached like any other.
    ''' </summary>
    Private Shared _dicChildWarehouseCache As Concurrent.ConcurrentDictionary(Of Long, List(Of Long)) = New Concurrent.ConcurrentDictionary(Of Long, List(Of Long))

#Region "GET"
    ''' <summary>
    ''' Finds the warehouse whose DebtorID matches by delegating to the condition overload of
    ''' GetWarehouse. If several warehouses share the debtor, only the first row the query returns
    ''' is mapped, because Populate_WMS_Warehouse reads row 0 and the query has no ORDER BY.
    ''' bHeaderOnly True skips the branch, address, telephone and email loading, and bGetImage adds
    ''' the image column.
    ''' </summary>
    Public Shared Function GetWarehouseByDebtorID(ByVal pDebtorID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bHeaderOnly As Boolean = False, Optional bGetImage As Boolean = False) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse

        Try

            ' The condition applies to the derived table built by GetSQL_WMS_Warehouse, so
            ' [DebtorID] names the inner select's column; pDebtorID is a Long, so for example 42
            ' gives ' WHERE [DebtorID] = 42'.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE [DebtorID] = " & pDebtorID, bHeaderOnly, bGetImage)

        Catch ex As Exception
            ' The exception is reported and the fresh cls_WMS_Warehouse created above is returned,
            ' so callers receive an empty object rather than Nothing on failure.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' get WMS_Warehouse 
    ''' </summary>
    Public Shared Function GetWarehouse(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal lWarehouseID As Long, Optional bHeaderOnly As Boolean = False, Optional bGetImage As Boolean = False) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
        Try
            ' Looks the warehouse up by its ID through the condition overload. An ID with no row
            ' gives back the blank entity that Populate_WMS_Warehouse creates, so callers cannot
            ' use Nothing to detect a missing warehouse.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE [ID] = " & lWarehouseID, bHeaderOnly, bGetImage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' get WMS_Warehouse for Machine Name
    ''' </summary>
    Public Shared Function GetWarehouseForMachineName(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sMachineName As String) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
        Try
            ' Matches LocalServerMachineName against the value formatted by Str2SQL. The full load
            ' of branch, address, telephones and emails runs because bHeaderOnly keeps its default
            ' of False, and the image is not read.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE [LocalServerMachineName] = " & typConnection.dbcConnector.Str2SQL(sMachineName))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    Public Shared Function GetWarehouseForGUID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal guid As Guid) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
        Try
            ' Unlike the other lookups, this goes through GetWarehouseWithGUID, which adds the
            ' GUID column to the select and loads no branch, address, telephone or email data.
            ' Guid.ToString gives the hyphenated 36-character form, which is quoted as a string
            ' literal.
            typWarehouse = clsWarehouse.GetWarehouseWithGUID(typConnection, " WHERE [GUID] = '" & guid.ToString & "'")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function
    ''' <summary>
    ''' get WMS_Warehouse for condition
    ''' </summary>
    Public Shared Function GetWarehouse(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sCondition As String, Optional bHeaderOnly As Boolean = False, Optional bGetImage As Boolean = False) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim sSQL As String
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
        Try
            Dim dtsDataset As DataSet
            With typConnection
                ' sCondition is any text that can follow the derived table, normally starting with
                ' WHERE; an empty string selects every warehouse, but only the first row is
                ' mapped.
                sSQL = GetSQL_WMS_Warehouse(typConnection, sCondition, bGetImage)
                dtsDataset = .dbcConnector.GetDataSet(sSQL)
                ' The skipped argument keeps lRow at 0, so only the first row of the result
                ' becomes the returned warehouse.
                typWarehouse = Populate_WMS_Warehouse(typConnection, dtsDataset, , bGetImage)
                ' With bHeaderOnly False, four more lookups follow the main row: the branch code
                ' and name, the address into typWarehouse.Address, and the telephone and email
                ' arrays keyed by ReferenceType.enumWarehouse and the warehouse ID.
                If Not bHeaderOnly Then
                    PopulateBranch(typConnection, typWarehouse)
                    clsAddress.GetAddress(typConnection, typWarehouse.AddressID, typWarehouse.Address)
                    typWarehouse.TelephoneNos = clsTelephone.Populate_Telephone(typConnection, ReferenceType.enumWarehouse, typWarehouse.ID)
                    typWarehouse.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.enumWarehouse, typWarehouse.ID)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function
    ''' <summary>
    ''' get WMS_Warehouse with GUID for condition
    ''' </summary>
    Public Shared Function GetWarehouseWithGUID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sCondition As String) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim sSQL As String
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
        Try
            Dim dtsDataset As DataSet
            With typConnection
                sSQL = GetSQL_WMS_WarehouseGUID(typConnection, sCondition)
                dtsDataset = .dbcConnector.GetDataSet(sSQL)
                ' No image is requested and no related records are loaded, so the result holds
                ' only the fields that Populate_WMS_Warehouse maps from the header row.
                typWarehouse = Populate_WMS_Warehouse(typConnection, dtsDataset)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function
    ''' <summary>
    ''' get WMS_WarehouseReceiptBin for condition
    ''' </summary>
    Public Shared Function GetWarehouseReceiptBin(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_BinLocation
        Dim typBinLocation As LANTAVIA.Entities.cls_WMS_BinLocation = New LANTAVIA.Entities.cls_WMS_BinLocation
        Try
            ' The subquery picks the ReceiptLocationID stored on the warehouse, so the bin is
            ' fetched by that ID in one round trip. If the warehouse does not exist, the subquery
            ' yields NULL, and ID = NULL matches no bin.
            typBinLocation = clsBinLocation.GetWMS_BinLocation("WHERE ID = (SELECT ReceiptLocationID FROM WMS_Warehouse WHERE ID = " & lWarehouseID & ")", typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBinLocation
    End Function
    ''' <summary>
    ''' get WMS_WarehouseCrossDockBin for condition
    ''' </summary>
    Public Shared Function GetWarehouseCrossDockBin(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_BinLocation
        Dim typBinLocation As LANTAVIA.Entities.cls_WMS_BinLocation = New LANTAVIA.Entities.cls_WMS_BinLocation
        Try
            ' Same pattern as GetWarehouseReceiptBin, except that the subquery reads
            ' CrossDockBinLocationID.
            typBinLocation = clsBinLocation.GetWMS_BinLocation("WHERE ID = (SELECT CrossDockBinLocationID FROM WMS_Warehouse WHERE ID = " & lWarehouseID & ")", typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBinLocation
    End Function
    ''' <summary>
    ''' get WMS_WarehouseDropShipBin for condition
    ''' </summary>
    Public Shared Function GetWarehouseDropShipBin(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_BinLocation
        Dim typBinLocation As LANTAVIA.Entities.cls_WMS_BinLocation = New LANTAVIA.Entities.cls_WMS_BinLocation
        Try
            ' Same pattern again with DropShipLocationID; the three bin getters differ only in the
            ' column named inside the subquery.
            typBinLocation = clsBinLocation.GetWMS_BinLocation("WHERE ID = (SELECT DropShipLocationID FROM WMS_Warehouse WHERE ID = " & lWarehouseID & ")", typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBinLocation
    End Function

    Public Shared Function GetWMS_WarehouseList(ByVal sSearchClause As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bGetImage As Boolean) As List(Of LANTAVIA.Entities.cls_WMS_Warehouse)
        Dim sSQL As String
        Dim typWarehouseList As List(Of LANTAVIA.Entities.cls_WMS_Warehouse) = New List(Of LANTAVIA.Entities.cls_WMS_Warehouse)
        Try
            ' sSearchClause is appended after the derived table, so it may hold a WHERE and also
            ' an ORDER BY on the resolved column names, for example ' WHERE Active = 1 ORDER BY
            ' Code'. bGetImage must reach both the SQL builder and the mapper, because the mapper
            ' reads WarehouseImage only when the flag is set and the column exists only then.
            sSQL = GetSQL_WMS_Warehouse(typConnection, sSearchClause, bGetImage)
            typWarehouseList = Populate_WMS_WarehouseList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, bGetImage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouseList
    End Function

#End Region

#Region "INSERT & UPDATE"

    ''' <summary>
    ''' Inserts a warehouse together with its GUID, optionally under an explicit ID, and is used by
    ''' the synchronisation overload below. The steps follow the same outline as InsertWarehouse:
    ''' the address first, then one batch holding the warehouse insert, the identity capture and the
    ''' email and telephone statements, and then the targets.
    ''' </summary>
    Public Shared Function InsertWarehouseWithGUID(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False, Optional bInsertByID As Boolean = False) As Boolean
        Dim bCont As Boolean
        Dim sSaveSQL As String
        Try
            sSaveSQL = ""
            Dim sImageParam As String = "@WarehouseImage"
            Dim htTable As Hashtable = New Hashtable

            ' When bWithinTxn is True, the caller owns the transaction: this method neither
            ' begins, commits nor rolls back, and signals failure only through its return value.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            ' The address is saved first because the warehouse row stores its AddressID; the ID
            ' that SaveAddress returns is written back onto the entity so that the insert SQL
            ' built below uses it.
            typWarehouse.AddressID = clsAddress.SaveAddress(typWarehouse.Address, typConnection)

            ' An AddressID of -1 or lower counts as a failed address save. In that case bCont
            ' stays False, no warehouse SQL is built, and the method goes straight to the rollback
            ' when it owns the transaction.
            If typWarehouse.AddressID > -1 Then
                bCont = True
            End If
            If bCont Then

                ' @WarehouseID is local to this batch; it is declared ahead of the insert so that
                ' the email and telephone statements appended later can reach the new row through
                ' it.
                sSaveSQL += "DECLARE @WarehouseID AS BIGINT " & vbNewLine

                ' When the image has changed, the insert names the @WarehouseImage parameter and
                ' the bytes go into htTable. Otherwise the literal NULL is written, so a new
                ' warehouse with an unchanged image gets an empty image column.
                If typWarehouse._ImageHasChanged Then
                    htTable(sImageParam) = clsImages.ImageToBytes(typWarehouse.WarehouseImage, EImageDocType.enumWarehouse, typConnection)
                    sSaveSQL += GetSQL_Insert_WMS_WarehouseWithGUID(typWarehouse, sImageParam, typConnection, bInsertByID) & vbNewLine
                Else
                    sSaveSQL += GetSQL_Insert_WMS_WarehouseWithGUID(typWarehouse, "NULL", typConnection, bInsertByID) & vbNewLine
                End If

                ' This SET must sit between the insert and the email and telephone SQL, because
                ' those statements were built with _SQL_ReferenceID = '@WarehouseID' and use
                ' whatever value the variable holds when they run.
                sSaveSQL += "SET @WarehouseID = @@IDENTITY " & vbNewLine

                sSaveSQL += SaveEmails(typWarehouse, typConnection) & vbNewLine
                sSaveSQL += SaveTelephoneNumbers(typWarehouse, typConnection) & vbNewLine

                ' htTable is passed only when it holds the image bytes, which matches the
                ' parameter name placed in the insert SQL under the same flag.
                If typWarehouse._ImageHasChanged Then
                    bCont = typConnection.dbcConnector.ExecTransaction(sSaveSQL, htTable)
                Else
                    bCont = typConnection.dbcConnector.ExecTransaction(sSaveSQL)
                End If

            End If

            If bCont Then
                ' Targets are saved through a separate call after the batch, still inside the
                ' transaction this method began, so a failure here also rolls back the warehouse
                ' insert.
                bCont = clsWarehouseTargets.SaveWarehouseTargets(typWarehouse, typConnection)
            End If

            If Not bWithinTxn Then
                ' A commit is attempted only when every step succeeded. A failed commit sets bCont
                ' to False, which leads into the rollback below, and the error reported is the one
                ' that dbcConnector recorded.
                If bCont Then bCont = typConnection.dbcConnector.CommitTransaction()
                If Not bCont Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            Return bCont

        Catch ex As Exception
            ' The rollback on an exception happens only when this method opened the transaction;
            ' inside a caller's transaction the exception is reported and False is returned,
            ' leaving the caller to roll back.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Seeds WMS_Warehouse from the Warehouses data set in syncSetup, but only when
    ''' GetWarehouseGUID with an empty condition returns no GUIDs. Each row becomes a
    ''' cls_WMS_Warehouse at its own row index, takes the row's GUID and is inserted in its own
    ''' transaction. The Boolean result of each insert is not used, so the loop goes on to later
    ''' rows after a failed insert.
    ''' </summary>
    Public Shared Sub InsertWarehouseWithGUID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal syncSetup As LANTAVIA.Entities.cls_SyncSetup, Optional bInsertByID As Boolean = False)
        Try
            If GetWarehouseGUID(typConnection, String.Empty).Count = 0 Then
                If syncSetup.Warehouses.Tables.Count > 0 Then
                    Dim dtWarehouses As DataTable = syncSetup.Warehouses.Tables(0)
                    For Each drNew As DataRow In dtWarehouses.Rows
                        ' IndexOf supplies the position that Populate_WMS_Warehouse needs, because
                        ' that mapper takes a data set and a row number rather than a DataRow.
                        Dim idx As Integer = dtWarehouses.Rows.IndexOf(drNew)
                        ' bGetImage is False, so the WarehouseImage column of the sync data is not
                        ' read for this row.
                        Dim typNew As cls_WMS_Warehouse = Populate_WMS_Warehouse(typConnection, syncSetup.Warehouses, idx, False)
                        ' Guid.Parse throws on a missing or malformed GUID; the catch below then
                        ' ends the whole loop, and rows already inserted stay committed because
                        ' each was inserted in its own transaction.
                        typNew.GUID = Guid.Parse(drNew("GUID").ToString)
                        InsertWarehouseWithGUID(typNew, typConnection, , bInsertByID)
                    Next
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Insert WMS_Warehouse
    ''' </summary>
    Public Shared Function InsertWarehouse(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWithinTxn As Boolean = False) As Boolean
        ' Same sequence as InsertWarehouseWithGUID without the GUID or an explicit ID. The insert
        ' here also writes DaysInAdvance, CutOffTime and AutoCreateCrossDockOrders, and the new ID
        ' is read back before the targets are saved.
        Dim bCont As Boolean
        Dim sSaveSQL As String
        Try
            sSaveSQL = ""
            Dim sImageParam As String = "@WarehouseImage"
            Dim htTable As Hashtable = New Hashtable

            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            typWarehouse.AddressID = clsAddress.SaveAddress(typWarehouse.Address, typConnection)

            ' bCont starts as False, the Boolean default, so it becomes True only through this
            ' check.
            If typWarehouse.AddressID > -1 Then
                bCont = True
            End If
            If bCont Then

                sSaveSQL += "DECLARE @WarehouseID AS BIGINT " & vbNewLine

                If typWarehouse._ImageHasChanged Then
                    htTable(sImageParam) = clsImages.ImageToBytes(typWarehouse.WarehouseImage, EImageDocType.enumWarehouse, typConnection)
                    sSaveSQL += GetSQL_Insert_WMS_Warehouse(typWarehouse, sImageParam, typConnection) & vbNewLine
                Else
                    sSaveSQL += GetSQL_Insert_WMS_Warehouse(typWarehouse, "NULL", typConnection) & vbNewLine
                End If

                ' The order is fixed: the INSERT, then the SET of @WarehouseID, then the child
                ' SQL. Moving the email or telephone SQL above the SET would run it while
                ' @WarehouseID is still NULL, as every declared but unassigned T-SQL variable is.
                sSaveSQL += "SET @WarehouseID = @@IDENTITY " & vbNewLine

                sSaveSQL += SaveEmails(typWarehouse, typConnection) & vbNewLine
                sSaveSQL += SaveTelephoneNumbers(typWarehouse, typConnection) & vbNewLine

                If typWarehouse._ImageHasChanged Then
                    bCont = typConnection.dbcConnector.ExecTransaction(sSaveSQL, htTable)
                Else
                    bCont = typConnection.dbcConnector.ExecTransaction(sSaveSQL)
                End If
                ' The new warehouse's ID (the newest of its code), which its targets and the caller's later saves name.
                If bCont Then typWarehouse.ID = CLng(typConnection.dbcConnector.GetDataSet("SELECT MAX([ID]) FROM [WMS_Warehouse] WHERE [Code] = @Code", "Table", New Hashtable From {{"@Code", typWarehouse.Code}}).Tables(0).Rows(0)(0))

            End If

            ' Targets are saved only after typWarehouse.ID has been set from the lookup above, so
            ' they refer to the newly inserted row.
            If bCont Then bCont = clsWarehouseTargets.SaveWarehouseTargets(typWarehouse, typConnection)

            If Not bWithinTxn Then
                If bCont Then bCont = typConnection.dbcConnector.CommitTransaction()
                If Not bCont Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            Return bCont

        Catch ex As Exception
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' update WMS_Warehouse 
    ''' </summary>
    Public Shared Function UpdateWarehouse(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bWIthinTxn As Boolean = False) As Boolean
        ' Works in this order: saves the address; builds the email and telephone SQL, then the
        ' warehouse UPDATE text, then saves the targets; runs the batch; finally updates the ML
        ' row for a non-default language when ML is not display-only. SaveWarehouseTargets is a
        ' separate call made before ExecTransaction, so the targets are written before the
        ' warehouse row, but both share the transaction when this method owns it.
        Dim bCont As Boolean
        Dim sSaveSQL As String
        Try
            sSaveSQL = ""
            Dim htTable As Hashtable = New Hashtable
            Dim sImageParam As String = "@WarehouseImage"

            If Not bWIthinTxn Then typConnection.dbcConnector.BeginTransaction()

            typWarehouse.AddressID = clsAddress.SaveAddress(typWarehouse.Address, typConnection)

            ' Because of the single-line If, bCont is True only when SaveAddress returned an ID
            ' above -1.
            If typWarehouse.AddressID > -1 Then bCont = True

            If bCont Then

                'Save relative records first
                sSaveSQL += SaveEmails(typWarehouse, typConnection) & vbNewLine
                sSaveSQL += SaveTelephoneNumbers(typWarehouse, typConnection) & vbNewLine


                ' Chooses the UPDATE statement by language mode. When ML is only for display, or
                ' the current language is the default one, the full statement writes Code,
                ' Description and the other ML-read columns straight to WMS_Warehouse; otherwise
                ' the NonML statement leaves them out. Example: default language 1, current
                ' language 2 and display-only False give the NonML statement, and the ML update
                ' further down then runs.
                If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    sSaveSQL += GetSQL_Update_WMS_Warehouse(typWarehouse, sImageParam, typConnection)
                Else
                    sSaveSQL += GetSQL_Update_WMS_Warehouse_NonML(typWarehouse, sImageParam, typConnection)
                End If

                ' The inner bCont test is always True at this point because the outer If already
                ' required it, so the targets are saved whenever the address save succeeded.
                If bCont Then bCont = clsWarehouseTargets.SaveWarehouseTargets(typWarehouse, typConnection)

            End If

            If bCont Then
                ' The image bytes are converted only now, after the SQL has been built. Both
                ' GetSQL_Update builders add '[WarehouseImage] = @WarehouseImage' under the same
                ' _ImageHasChanged flag, so the parameter is supplied exactly when the SQL names
                ' it.
                If typWarehouse._ImageHasChanged Then
                    htTable(sImageParam) = clsImages.ImageToBytes(typWarehouse.WarehouseImage, EImageDocType.enumWarehouse, typConnection)
                    bCont = typConnection.dbcConnector.ExecTransaction(sSaveSQL, htTable)
                Else
                    bCont = typConnection.dbcConnector.ExecTransaction(sSaveSQL)
                End If
            End If

            ' This mirrors the earlier choice: the ML row is updated only in the case that used
            ' the NonML statement, and only after the batch succeeded. Its result replaces bCont,
            ' so a failed ML update rolls everything back when this method owns the transaction.
            If bCont AndAlso (Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False _
            And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                bCont = clsWarehouse_ML.Update_WMS_Warehouse_ML(typWarehouse, typConnection)
            End If

            If Not bWIthinTxn Then
                If bCont Then bCont = typConnection.dbcConnector.CommitTransaction()
                If Not bCont Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            Return bCont
        Catch ex As Exception
            If Not bWIthinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

#Region "IS & VALIDATION functions"

    ''' <summary>
    ''' Returns True when a warehouse other than lExceptID has the given Code. The query runs over
    ''' the derived table, so Code here is the column that GetSQL_MLField produces for the current
    ''' language. Pass the warehouse's own ID when editing so the warehouse does not match itself;
    ''' an error gives False.
    ''' </summary>
    Public Shared Function IsExist_Warehouse(ByVal sCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Dim sSQL As String
        Dim dtsDataset As DataSet
        With typConnection
            Try
                Dim sCondition As String = " WHERE Code = " & .dbcConnector.Str2SQL(sCode)
                ' Only positive IDs add the exclusion, so 0 or a negative value compares against
                ' every row.
                If lExceptID > 0 Then
                    sCondition += " AND ID <> " & lExceptID
                End If
                sSQL = GetSQL_WMS_Warehouse(typConnection, sCondition)
                dtsDataset = .dbcConnector.GetDataSet(sSQL)
                ' A DatasetIsEmpty result of True means no row matched and the code is free; False
                ' means at least one row matched and the code is taken.
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        Return False
                    Case TrueFalseErrorType.False
                        Return True
                End Select
            Catch ex As Exception
                .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return False
        End With
    End Function

    Public Shared Function IsWarehouseSingleBin(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean

        Dim sSQL As String
        Dim dtsDataset As DataSet
        With typConnection
            Try
                ' Reads SingleBinProduct straight from WMS_Warehouse for one ID, without the ML
                ' join. '1' gives True, while '0', a missing warehouse or an error gives False.
                sSQL = "SELECT SingleBinProduct FROM WMS_Warehouse WHERE ID = " & lWarehouseID
                dtsDataset = .dbcConnector.GetDataSet(sSQL)
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        'Do nothing
                    Case TrueFalseErrorType.False
                        ' Val turns the column text into a number before the comparison, so a
                        ' NULL, whose ToString is empty text, counts as 0.
                        If Val(dtsDataset.Tables(0).Rows(0).Item("SingleBinProduct").ToString) = 1 Then
                            Return True
                        Else
                            Return False
                        End If
                End Select
            Catch ex As Exception
                .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return False
        End With
    End Function

    Public Shared Function InStockTake(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCont = True
        Dim sSQL As String
        Dim dtsDataset As DataSet
        With typConnection
            Try
                ' Checks whether the warehouse row has InStocktake = 1; a successful query that
                ' finds no such row returns False, and a matching row leaves bCont at its initial
                ' True.
                sSQL = "SELECT [ID] " _
                & "FROM WMS_Warehouse " & "WHERE [InStocktake] = " & 1 & " AND ID = " & lWarehouseID
                dtsDataset = .dbcConnector.GetDataSet(sSQL)
                Select Case .dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                        Return False
                End Select
            Catch ex As Exception
                .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End With
        Return bCont
    End Function

#End Region

#Region "Save Sub Functions"

    Public Shared Function SaveEmails(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim lIdx As Integer
        Dim sSaveSQL As String = ""
        Try
            For lIdx = 0 To typWarehouse.EmailAddresses.Length - 1
                With typWarehouse.EmailAddresses(lIdx)
                    ' For a warehouse whose ID is still 0, each email's own ID is also forced to 0
                    ' before its SQL is built, alongside ReferenceID 0 and the @WarehouseID
                    ' reference.
                    If typWarehouse.ID = 0 Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.enumWarehouse
                    .ReferenceID = typWarehouse.ID
                    ._SQL_ReferenceID = "@WarehouseID"
                End With
                sSaveSQL += clsEmail.GetSQL_SaveEmail(typWarehouse.EmailAddresses(lIdx), typConnection)
            Next
        Catch ex As Exception
            ' On failure, the whole string is replaced by a call to LogCriticalError that names
            ' this method, so the batch that includes it runs that call instead of any email
            ' statement built so far.
            sSaveSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSaveSQL
    End Function

    Public Shared Function SaveTelephoneNumbers(ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim lIdx As Integer
        Dim sSaveSQL As String = ""
        Try
            For lIdx = 0 To typWarehouse.TelephoneNos.Length - 1
                With typWarehouse.TelephoneNos(lIdx)
                    If typWarehouse.ID = 0 Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.enumWarehouse
                    .ReferenceID = typWarehouse.ID
                    ._SQL_ReferenceID = "@WarehouseID"
                End With
                sSaveSQL += clsTelephone.GetSQL_SaveTelephone(typWarehouse.TelephoneNos(lIdx), typConnection)
            Next
        Catch ex As Exception
            sSaveSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSaveSQL
    End Function

#End Region

#Region "Populate Sub Function"

    ''' <summary>
    ''' Loads the warehouse's branch by BranchID and copies only its Code and Name onto _BranchCode
    ''' and _BranchName; the branch object itself is not kept on the warehouse.
    ''' </summary>
    Public Shared Sub PopulateBranch(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse)
        Dim sSQL As String
        Dim dtsDataset As DataSet
        Dim typBranch As cls_Branch
        Try
            With typConnection
                sSQL = ""
                sSQL = clsBranch.GetSQL_Branch(typConnection, "WHERE ID = " & typWarehouse.BranchID)
                dtsDataset = .dbcConnector.GetDataSet(sSQL)
                typBranch = clsBranch.Populate_Branch(typConnection, dtsDataset, 0)
                typWarehouse._BranchCode = typBranch.Code
                typWarehouse._BranchName = typBranch.Name
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Maps every row of the first table into a new cls_WMS_Warehouse. An empty data set gives an
    ''' empty list, and an error is reported and also gives an empty list. Column names must match
    ''' those produced by GetSQL_WMS_Warehouse; reading a column that the select left out raises an
    ''' exception, which ends the loop and returns the warehouses already added.
    ''' </summary>
    Public Shared Function Populate_WMS_WarehouseList(ByVal dtsDataset As DataSet, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal bGetImage As Boolean) As List(Of cls_WMS_Warehouse)
        Dim typWarehouseList As List(Of cls_WMS_Warehouse) = New List(Of cls_WMS_Warehouse)
        Try
            Dim eIsEmpty As TrueFalseErrorType
            eIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eIsEmpty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each drData As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
                        ' These plain assignments rely on implicit conversion of the column value.
                        ' Only LastUpdated, CutOffTime and WarehouseImage are tested for DBNull,
                        ' so a NULL in any other numeric or flag column raises here, while string
                        ' columns turn NULL into empty text through ToString.
                        typWarehouse.ID = drData.Item("ID")
                        typWarehouse.Code = drData.Item("Code").ToString
                        typWarehouse.Description = drData.Item("Description").ToString
                        typWarehouse.BranchID = drData.Item("BranchID")
                        typWarehouse.AddressID = drData.Item("AddressID")
                        typWarehouse.ContactPerson = drData.Item("ContactPerson").ToString
                        typWarehouse.Notes = drData.Item("Notes").ToString
                        typWarehouse.UserDef1 = drData.Item("UserDef1").ToString
                        typWarehouse.UserDef2 = drData.Item("UserDef2").ToString
                        typWarehouse.UserDef3 = drData.Item("UserDef3").ToString
                        typWarehouse.UserDef4 = drData.Item("UserDef4").ToString
                        typWarehouse.Active = drData.Item("Active")
                        ' A NULL LastUpdated leaves the entity's own default value in place.
                        If Not IsDBNull(drData.Item("LastUpdated")) Then typWarehouse.LastUpdated = drData.Item("LastUpdated")
                        typWarehouse.SingleBinProduct = drData.Item("SingleBinProduct")
                        typWarehouse.InStocktake = drData.Item("InStocktake")
                        typWarehouse.DebtorID = drData.Item("DebtorID")
                        typWarehouse.RequireDefaultBin = drData.Item("RequireDefaultBin")
                        typWarehouse.DepotID = drData.Item("DepotID")
                        typWarehouse.WIPBinLocationID = drData.Item("WIPBinLocationID")
                        typWarehouse.FGBinLocationID = drData.Item("FGBinLocationID")
                        typWarehouse.ReceiptLocationID = drData.Item("ReceiptLocationID")
                        typWarehouse.DespatchLocationID = drData.Item("DespatchLocationID")
                        typWarehouse.RFBarcodeFlag = drData.Item("RFBarcodeFlag")
                        typWarehouse.OperatorPickFlag = drData.Item("OperatorPickFlag")
                        typWarehouse.CrossDockBinLocationID = drData.Item("CrossDockBinLocationID")
                        typWarehouse.IsShipper = drData.Item("IsShipper")
                        typWarehouse.ParentWarehouseID = drData.Item("ParentWarehouseID")
                        typWarehouse.UseCycleCounting = drData.Item("UseCycleCounting")
                        typWarehouse.LocalServerMachineName = drData.Item("LocalServerMachineName").ToString
                        typWarehouse.DropShipLocationID = drData.Item("DropShipLocationID")
                        ' AndAlso matters here: when bGetImage is False the WarehouseImage column
                        ' is not in the select, and the short-circuit keeps drData.Item from being
                        ' asked for it. Unlike Populate_WMS_Warehouse, this mapper sets the image
                        ' to Nothing explicitly whenever it is not loaded.
                        If bGetImage AndAlso Not IsDBNull(drData.Item("WarehouseImage")) Then
                            typWarehouse.WarehouseImage = clsImages.BytesToImage(drData.Item("WarehouseImage"), typConnection)
                        Else
                            typWarehouse.WarehouseImage = Nothing
                        End If
                        typWarehouse.SenderReceiverID = drData.Item("SenderReceiverID")
                        typWarehouse.OrderNumberPrefix = drData.Item("OrderNumberPrefix").ToString
                        typWarehouse.StkTransferAdjustmentsLocationID = drData.Item("StkTransferAdjustmentsLocationID")
                        typWarehouse.AllocationSequence = drData.Item("AllocationSequence")
                        typWarehouse.DaysInAdvance = drData.Item("DaysInAdvance")
                        If Not IsDBNull(drData.Item("CutOffTime")) Then
                            typWarehouse.CutOffTime = drData.Item("CutOffTime")
                        End If
                        typWarehouse.AutoCreateCrossDockOrders = drData.Item("AutoCreateCrossDockOrders")

                        typWarehouseList.Add(typWarehouse)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouseList
    End Function

    ''' <summary>
    ''' Maps one row of the first table, chosen by lRow (default 0). When the set is empty or the
    ''' check errors, the blank entity is returned unchanged, and that is what the single-warehouse
    ''' getters hand back for a missing warehouse. The same DBNull rules apply as in the list
    ''' mapper.
    ''' </summary>
    Public Shared Function Populate_WMS_Warehouse(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dstDataset As DataSet, Optional lRow As Long = 0, Optional bGetImage As Boolean = False) As LANTAVIA.Entities.cls_WMS_Warehouse
        Dim typWarehouse As LANTAVIA.Entities.cls_WMS_Warehouse = New LANTAVIA.Entities.cls_WMS_Warehouse
        With typConnection
            Try
                Dim eResult As TrueFalseErrorType = .dbcConnector.DatasetIsEmpty(dstDataset)
                Select Case eResult
                    Case TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.False
                        ' lRow must be below the table's row count; an index out of range raises
                        ' before any field is set, so the exception is reported and the blank
                        ' entity is returned.
                        With dstDataset.Tables(0).Rows(lRow)
                            typWarehouse.ID = .Item("ID")
                            typWarehouse.Code = .Item("Code").ToString
                            typWarehouse.Description = .Item("Description").ToString
                            typWarehouse.AddressID = .Item("AddressID")
                            typWarehouse.BranchID = .Item("BranchID")
                            typWarehouse.ContactPerson = .Item("ContactPerson").ToString
                            typWarehouse.Notes = .Item("Notes").ToString
                            typWarehouse.DebtorID = .Item("DebtorID")
                            typWarehouse.UserDef1 = .Item("UserDef1").ToString
                            typWarehouse.UserDef2 = .Item("UserDef2").ToString
                            typWarehouse.UserDef3 = .Item("UserDef3").ToString
                            typWarehouse.UserDef4 = .Item("UserDef4").ToString
                            typWarehouse.Active = .Item("Active")
                            If Not IsDBNull(.Item("LastUpdated")) Then
                                typWarehouse.LastUpdated = .Item("LastUpdated")
                            End If
                            typWarehouse.SingleBinProduct = .Item("SingleBinProduct")
                            typWarehouse.InStocktake = .Item("InStocktake")
                            typWarehouse.RequireDefaultBin = .Item("RequireDefaultBin")
                            typWarehouse.DepotID = .Item("DepotID")
                            typWarehouse.WIPBinLocationID = .Item("WIPBinLocationID")
                            typWarehouse.FGBinLocationID = .Item("FGBinLocationID")
                            typWarehouse.ReceiptLocationID = .Item("ReceiptLocationID")
                            typWarehouse.DespatchLocationID = .Item("DespatchLocationID")
                            typWarehouse.CrossDockBinLocationID = .Item("CrossDockBinLocationID")
                            typWarehouse.RFBarcodeFlag = .Item("RFBarcodeFlag")
                            typWarehouse.OperatorPickFlag = .Item("OperatorPickFlag")
                            typWarehouse.IsShipper = .Item("IsShipper")
                            typWarehouse.ParentWarehouseID = .Item("ParentWarehouseID")
                            typWarehouse.UseCycleCounting = .Item("UseCycleCounting")
                            typWarehouse.LocalServerMachineName = .Item("LocalServerMachineName").ToString
                            typWarehouse.DropShipLocationID = .Item("DropShipLocationID")
                            typWarehouse.SenderReceiverID = .Item("SenderReceiverID")
                            typWarehouse.OrderNumberPrefix = .Item("OrderNumberPrefix").ToString
                            typWarehouse.StkTransferAdjustmentsLocationID = .Item("StkTransferAdjustmentsLocationID")
                            typWarehouse.AllocationSequence = .Item("AllocationSequence")
                            typWarehouse.DaysInAdvance = .Item("DaysInAdvance")
                            If Not IsDBNull(.Item("CutOffTime")) Then
                                typWarehouse.CutOffTime = .Item("CutOffTime")
                            End If
                            typWarehouse.AutoCreateCrossDockOrders = .Item("AutoCreateCrossDockOrders")


                            ' When bGetImage is False, the WarehouseImage property keeps whatever
                            ' the constructor gave it; the column is read only under this flag
                            ' because the select includes it only then.
                            If bGetImage Then
                                If Not IsDBNull(.Item("WarehouseImage")) Then
                                    typWarehouse.WarehouseImage = clsImages.BytesToImage(.Item("WarehouseImage"), typConnection)
                                Else
                                    typWarehouse.WarehouseImage = Nothing
                                End If
                            End If

                        End With
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End With
        Return typWarehouse
    End Function

#End Region

#Region "GET SQL Functions"
    ''' <summary>
    ''' Builds a full UPDATE of one WMS_Warehouse row by ID, writing every editable column,
    ''' including the ML-read ones. Strings pass through Str2SQL, dates through Date2SQL, Booleans
    ''' through CType to Integer (VB gives -1 for True and 0 for False), and numbers go in as their
    ''' text. LastUpdated always comes from the server clock through getdate(), and
    ''' AllocationSequence is not written here; UpdateAllocationSequence sets that column.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Warehouse(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal sImageName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_Warehouse
                sSQL = " UPDATE [WMS_Warehouse] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Code)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Description)
                sSQL += ", [BranchID] = " & typWMS_Warehouse.BranchID
                sSQL += ", [AddressID] = " & typWMS_Warehouse.AddressID
                sSQL += ", [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.ContactPerson)
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Notes)
                sSQL += ", [DebtorID] = " & typWMS_Warehouse.DebtorID
                sSQL += ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef1)
                sSQL += ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef2)
                sSQL += ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef3)
                sSQL += ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef4)
                sSQL += ", [Active] = " & CType(typWMS_Warehouse.Active, Integer)
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [SingleBinProduct] = " & typWMS_Warehouse.SingleBinProduct
                sSQL += ", [InStocktake] = " & typWMS_Warehouse.InStocktake
                sSQL += ", [RequireDefaultBin] = " & typWMS_Warehouse.RequireDefaultBin
                sSQL += ", [DepotID] = " & typWMS_Warehouse.DepotID
                sSQL += ", [WIPBinLocationID] = " & typWMS_Warehouse.WIPBinLocationID
                sSQL += ", [FGBinLocationID] = " & typWMS_Warehouse.FGBinLocationID
                sSQL += ", [ReceiptLocationID] = " & typWMS_Warehouse.ReceiptLocationID
                sSQL += ", [DespatchLocationID] = " & typWMS_Warehouse.DespatchLocationID
                sSQL += ", [CrossDockBinLocationID] = " & typWMS_Warehouse.CrossDockBinLocationID
                sSQL += ", [RFBarcodeFlag] = " & CType(typWMS_Warehouse.RFBarcodeFlag, Integer)
                sSQL += ", [OperatorPickFlag] = " & CType(typWMS_Warehouse.OperatorPickFlag, Integer)
                sSQL += ", [IsShipper] = " & CType(typWMS_Warehouse.IsShipper, Integer)
                sSQL += ", [ParentWarehouseID] = " & typWMS_Warehouse.ParentWarehouseID
                sSQL += ", [UseCycleCounting] = " & CType(typWMS_Warehouse.UseCycleCounting, Integer)
                sSQL += ", [LocalServerMachineName] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.LocalServerMachineName)
                sSQL += ", [DropShipLocationID] = " & typWMS_Warehouse.DropShipLocationID
                sSQL += ", [SenderReceiverID] = " & typWMS_Warehouse.SenderReceiverID
                sSQL += ", [OrderNumberPrefix] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.OrderNumberPrefix)
                sSQL += ", [StkTransferAdjustmentsLocationID] = " & typWMS_Warehouse.StkTransferAdjustmentsLocationID
                sSQL += ", [DaysInAdvance] = " & typWMS_Warehouse.DaysInAdvance
                sSQL += ", [CutOffTime] = " & typConnection.dbcConnector.Date2SQL(typWMS_Warehouse.CutOffTime)
                sSQL += ", [AutoCreateCrossDockOrders] = " & CType(typWMS_Warehouse.AutoCreateCrossDockOrders, Integer)
                ' The image column is written only when the flag is set, so an update with an
                ' unchanged image keeps the stored bytes; sImageName is then the parameter name
                ' that UpdateWarehouse also places in its Hashtable.
                If ._ImageHasChanged Then
                    sSQL += ", [WarehouseImage] = " & sImageName
                End If
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= typWMS_Warehouse.ID
            End With

        Catch ex As Exception
            ' If building fails, the caller receives a call to LogCriticalError with this method's
            ' name instead of an UPDATE, so the batch that contains it does not change the row.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Update WMS_Warehouse for NON Multi - language mode
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Warehouse_NonML(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal sImageName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' In language <> 1, Multi - language operates so other languages can be added
            ' After multi-language is turned off, some of the fields are multilingual
            ' and will show blank if translated from another language.  Only field which
            ' can be updated without this issue are updated for non ML mode

            With typWMS_Warehouse
                ' Leaves out Code, Description, ContactPerson and UserDef1 to UserDef4, the
                ' columns that GetSQL_WMS_Warehouse reads through GetSQL_MLField. DaysInAdvance,
                ' CutOffTime and AutoCreateCrossDockOrders are not in this statement either.
                ' UpdateWarehouse follows this statement with
                ' clsWarehouse_ML.Update_WMS_Warehouse_ML.
                sSQL = " UPDATE [WMS_Warehouse] "
                sSQL += " SET "
                sSQL += "  [BranchID] = " & typWMS_Warehouse.BranchID
                sSQL += ", [AddressID] = " & typWMS_Warehouse.AddressID
                sSQL += ", [DebtorID] = " & typWMS_Warehouse.DebtorID
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Notes)
                sSQL += ", [Active] = " & CType(typWMS_Warehouse.Active, Integer)
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [SingleBinProduct] = " & typWMS_Warehouse.SingleBinProduct
                sSQL += ", [InStocktake] = " & typWMS_Warehouse.InStocktake
                sSQL += ", [RequireDefaultBin] = " & typWMS_Warehouse.RequireDefaultBin
                sSQL += ", [DepotID] = " & typWMS_Warehouse.DepotID
                sSQL += ", [WIPBinLocationID] = " & typWMS_Warehouse.WIPBinLocationID
                sSQL += ", [FGBinLocationID] = " & typWMS_Warehouse.FGBinLocationID
                sSQL += ", [ReceiptLocationID] = " & typWMS_Warehouse.ReceiptLocationID
                sSQL += ", [DespatchLocationID] = " & typWMS_Warehouse.DespatchLocationID
                sSQL += ", [CrossDockBinLocationID] = " & typWMS_Warehouse.CrossDockBinLocationID
                sSQL += ", [RFBarcodeFlag] = " & CType(typWMS_Warehouse.RFBarcodeFlag, Integer)
                sSQL += ", [OperatorPickFlag] = " & CType(typWMS_Warehouse.OperatorPickFlag, Integer)
                sSQL += ", [IsShipper] = " & CType(typWMS_Warehouse.IsShipper, Integer)
                sSQL += ", [ParentWarehouseID] = " & typWMS_Warehouse.ParentWarehouseID
                sSQL += ", [UseCycleCounting] = " & CType(typWMS_Warehouse.UseCycleCounting, Integer)
                sSQL += ", [LocalServerMachineName] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.LocalServerMachineName)
                sSQL += ", [DropShipLocationID] = " & typWMS_Warehouse.DropShipLocationID
                sSQL += ", [SenderReceiverID] = " & typWMS_Warehouse.SenderReceiverID
                sSQL += ", [OrderNumberPrefix] = " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.OrderNumberPrefix)
                sSQL += ", [StkTransferAdjustmentsLocationID] = " & typWMS_Warehouse.StkTransferAdjustmentsLocationID
                If ._ImageHasChanged Then
                    sSQL += ", [WarehouseImage] = " & sImageName
                End If
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= typWMS_Warehouse.ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Insert_WMS_WarehouseWithGUID(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal sImageName As String,
                                                              ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional bInsertByID As Boolean = False) As String
        ' Builds the INSERT used for synchronised warehouses. With bInsertByID, the statement is
        ' wrapped in SET IDENTITY_INSERT ON and OFF and writes typWMS_Warehouse.ID into the ID
        ' column, so the row gets exactly that ID; without the flag, the database assigns the ID.
        Dim sSQL As String = ""
        Try
            If bInsertByID Then
                sSQL += " SET IDENTITY_INSERT WMS_Warehouse ON "
            End If

            With typWMS_Warehouse
                sSQL += " INSERT INTO [WMS_Warehouse] "
                sSQL += " ( "
                ' The ID column and its value are added at the front of both lists under the same
                ' flag, which keeps every later column paired with its value.
                If bInsertByID Then
                    sSQL += " [ID], "
                End If

                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [AddressID] "
                sSQL += ", [BranchID] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [DebtorID] "
                sSQL += ", [Notes] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [Active] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [SingleBinProduct] "
                sSQL += ", [InStocktake] "
                sSQL += ", [RequireDefaultBin] "
                sSQL += ", [DepotID] "
                sSQL += ", [WIPBinLocationID] "
                sSQL += ", [FGBinLocationID] "
                sSQL += ", [ReceiptLocationID] "
                sSQL += ", [DespatchLocationID] "
                sSQL += ", [CrossDockBinLocationID] "
                sSQL += ", [RFBarcodeFlag] "
                sSQL += ", [OperatorPickFlag] "
                sSQL += ", [IsShipper] "
                sSQL += ", [ParentWarehouseID] "
                sSQL += ", [UseCycleCounting] "
                sSQL += ", [LocalServerMachineName] "
                sSQL += ", [DropShipLocationID] "
                sSQL += ", [WarehouseImage] "
                sSQL += ", [SenderReceiverID] "
                sSQL += ", [OrderNumberPrefix] "
                sSQL += ", [StkTransferAdjustmentsLocationID] "
                sSQL += ", [AllocationSequence] "
                ' GUID is the last column here, and its value is the quoted hyphenated text of the
                ' Guid. This statement has no DaysInAdvance, CutOffTime or
                ' AutoCreateCrossDockOrders columns, unlike GetSQL_Insert_WMS_Warehouse.
                sSQL += ", [GUID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                If bInsertByID Then
                    sSQL += typWMS_Warehouse.ID & ", "
                End If
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Description)
                sSQL += ", " & typWMS_Warehouse.AddressID
                sSQL += ", " & typWMS_Warehouse.BranchID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.ContactPerson)
                sSQL += ", " & typWMS_Warehouse.DebtorID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Notes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef4)
                sSQL += ", " & CType(typWMS_Warehouse.Active, Integer)
                ' LastUpdated comes from the entity here, unlike the update builders, which use
                ' getdate().
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(typWMS_Warehouse.LastUpdated)
                sSQL += ", " & typWMS_Warehouse.SingleBinProduct
                sSQL += ", " & typWMS_Warehouse.InStocktake
                sSQL += ", " & typWMS_Warehouse.RequireDefaultBin
                sSQL += ", " & typWMS_Warehouse.DepotID
                sSQL += ", " & typWMS_Warehouse.WIPBinLocationID
                sSQL += ", " & typWMS_Warehouse.FGBinLocationID
                sSQL += ", " & typWMS_Warehouse.ReceiptLocationID
                sSQL += ", " & typWMS_Warehouse.DespatchLocationID
                sSQL += ", " & typWMS_Warehouse.CrossDockBinLocationID
                sSQL += ", " & CType(typWMS_Warehouse.RFBarcodeFlag, Integer)
                sSQL += ", " & CType(typWMS_Warehouse.OperatorPickFlag, Integer)
                sSQL += ", " & CType(typWMS_Warehouse.IsShipper, Integer)
                sSQL += ", " & typWMS_Warehouse.ParentWarehouseID
                sSQL += ", " & CType(typWMS_Warehouse.UseCycleCounting, Integer)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.LocalServerMachineName)
                sSQL += ", " & typWMS_Warehouse.DropShipLocationID
                ' sImageName is either the @WarehouseImage parameter name or the literal NULL,
                ' whichever the insert method chose from _ImageHasChanged.
                sSQL += ", " & sImageName
                sSQL += ", " & typWMS_Warehouse.SenderReceiverID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.OrderNumberPrefix)
                sSQL += ", " & typWMS_Warehouse.StkTransferAdjustmentsLocationID
                sSQL += ", " & typWMS_Warehouse.AllocationSequence
                sSQL += ", '" & typWMS_Warehouse.GUID.ToString & "'"
                sSQL += " ) "
            End With
            ' SQL Server allows IDENTITY_INSERT ON for only one table per session at a time, so it
            ' is switched off again in the same text right after the insert.
            If bInsertByID Then
                sSQL += " SET IDENTITY_INSERT WMS_Warehouse OFF "
            End If
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for a new warehouse whose ID the database assigns. The column list and the
    ''' VALUES list are parallel, so the Nth value fills the Nth column, and a new column must be
    ''' added at the same position in both. Example: [Code] comes first and pairs with
    ''' Str2SQL(Code); [WarehouseImage] is 30th and pairs with sImageName.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_Warehouse(ByVal typWMS_Warehouse As LANTAVIA.Entities.cls_WMS_Warehouse, ByVal sImageName As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_Warehouse
                sSQL = " INSERT INTO [WMS_Warehouse] "
                sSQL += " ( "

                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [AddressID] "
                sSQL += ", [BranchID] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [DebtorID] "
                sSQL += ", [Notes] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [Active] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [SingleBinProduct] "
                sSQL += ", [InStocktake] "
                sSQL += ", [RequireDefaultBin] "
                sSQL += ", [DepotID] "
                sSQL += ", [WIPBinLocationID] "
                sSQL += ", [FGBinLocationID] "
                sSQL += ", [ReceiptLocationID] "
                sSQL += ", [DespatchLocationID] "
                sSQL += ", [CrossDockBinLocationID] "
                sSQL += ", [RFBarcodeFlag] "
                sSQL += ", [OperatorPickFlag] "
                sSQL += ", [IsShipper] "
                sSQL += ", [ParentWarehouseID] "
                sSQL += ", [UseCycleCounting] "
                sSQL += ", [LocalServerMachineName] "
                sSQL += ", [DropShipLocationID] "
                sSQL += ", [WarehouseImage] "
                sSQL += ", [SenderReceiverID] "
                sSQL += ", [OrderNumberPrefix] "
                sSQL += ", [StkTransferAdjustmentsLocationID] "
                sSQL += ", [AllocationSequence] "
                sSQL += ", [DaysInAdvance] "
                sSQL += ", [CutOffTime] "
                sSQL += ", [AutoCreateCrossDockOrders] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Description)
                sSQL += ", " & typWMS_Warehouse.AddressID
                sSQL += ", " & typWMS_Warehouse.BranchID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.ContactPerson)
                sSQL += ", " & typWMS_Warehouse.DebtorID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.Notes)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.UserDef4)
                sSQL += ", " & CType(typWMS_Warehouse.Active, Integer)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(typWMS_Warehouse.LastUpdated)
                sSQL += ", " & typWMS_Warehouse.SingleBinProduct
                sSQL += ", " & typWMS_Warehouse.InStocktake
                sSQL += ", " & typWMS_Warehouse.RequireDefaultBin
                sSQL += ", " & typWMS_Warehouse.DepotID
                sSQL += ", " & typWMS_Warehouse.WIPBinLocationID
                sSQL += ", " & typWMS_Warehouse.FGBinLocationID
                sSQL += ", " & typWMS_Warehouse.ReceiptLocationID
                sSQL += ", " & typWMS_Warehouse.DespatchLocationID
                sSQL += ", " & typWMS_Warehouse.CrossDockBinLocationID
                sSQL += ", " & CType(typWMS_Warehouse.RFBarcodeFlag, Integer)
                sSQL += ", " & CType(typWMS_Warehouse.OperatorPickFlag, Integer)
                sSQL += ", " & CType(typWMS_Warehouse.IsShipper, Integer)
                sSQL += ", " & typWMS_Warehouse.ParentWarehouseID
                sSQL += ", " & CType(typWMS_Warehouse.UseCycleCounting, Integer)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.LocalServerMachineName)
                sSQL += ", " & typWMS_Warehouse.DropShipLocationID
                sSQL += ", " & sImageName
                sSQL += ", " & typWMS_Warehouse.SenderReceiverID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(typWMS_Warehouse.OrderNumberPrefix)
                sSQL += ", " & typWMS_Warehouse.StkTransferAdjustmentsLocationID
                sSQL += ", " & typWMS_Warehouse.AllocationSequence
                sSQL += ", " & typWMS_Warehouse.DaysInAdvance
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(typWMS_Warehouse.CutOffTime)
                sSQL += ", " & CType(typWMS_Warehouse.AutoCreateCrossDockOrders, Integer)
                sSQL += " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>_WMS_Warehouse</summary>
    Public Shared Function GetSQL_WMS_Warehouse(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional bGetImage As Boolean = False, Optional bGetGUID As Boolean = False) As String
        ' Builds the standard warehouse select. The inner SELECT joins WMS_Warehouse_ML for the
        ' current language only and takes Code, Description, ContactPerson and UserDef1 to
        ' UserDef4 through clsCommonFunctions.GetSQL_MLField. The outer SELECT * wraps it as a
        ' derived table named [WMS_Warehouse], so sCondition can filter or sort on the resolved
        ' column names without table prefixes. The mappers read these columns by name, so
        ' GetSQL_MLField must produce them under the same names.
        Dim sSQL = ""
        With typConnection
            Dim chlHandler As CentralHandlerLibrary.Handler = .chlHandler
            Dim dbcConnector As LANTAVIA.Interfaces.IDatabaseInterface = .dbcConnector

            Try
                sSQL = "SELECT * FROM("
                sSQL += " SELECT "
                sSQL += "  [WMS_Warehouse].[ID] "
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "Code")
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_Warehouse", "WMS_Warehouse_ML", "Description")
                sSQL += ", [WMS_Warehouse].[AddressID] "
                sSQL += ", [WMS_Warehouse].[BranchID] "
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ContactPerson", "WMS_Warehouse", "WMS_Warehouse_ML", "ContactPerson")
                sSQL += ", [WMS_Warehouse].[DebtorID] "
                sSQL += ", [WMS_Warehouse].[Notes] "
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef1")
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef2")
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef3")
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef4")
                sSQL += ", [WMS_Warehouse].[Active] "
                sSQL += ", [WMS_Warehouse].[LastUpdated] "
                sSQL += ", [WMS_Warehouse].[SingleBinProduct] "
                sSQL += ", [WMS_Warehouse].[InStocktake] "
                sSQL += ", [WMS_Warehouse].[RequireDefaultBin] "
                sSQL += ", [WMS_Warehouse].[DepotID] "
                sSQL += ", [WMS_Warehouse].[WIPBinLocationID] "
                sSQL += ", [WMS_Warehouse].[FGBinLocationID] "
                sSQL += ", [WMS_Warehouse].[ReceiptLocationID] "
                sSQL += ", [WMS_Warehouse].[DespatchLocationID] "
                sSQL += ", [WMS_Warehouse].[CrossDockBinLocationID] "
                sSQL += ", [WMS_Warehouse].[RFBarcodeFlag] "
                sSQL += ", [WMS_Warehouse].[OperatorPickFlag] "
                sSQL += ", [WMS_Warehouse].[IsShipper] "
                sSQL += ", [WMS_Warehouse].[ParentWarehouseID] "
                sSQL += ", [WMS_Warehouse].[UseCycleCounting] "
                sSQL += ", [WMS_Warehouse].[LocalServerMachineName] "
                sSQL += ", [WMS_Warehouse].[DropShipLocationID] "
                sSQL += ", [WMS_Warehouse].[SenderReceiverID] "
                sSQL += ", [WMS_Warehouse].[OrderNumberPrefix] "
                sSQL += ", [WMS_Warehouse].[StkTransferAdjustmentsLocationID] "
                sSQL += ", [WMS_Warehouse].[AllocationSequence] "
                sSQL += ", [WMS_Warehouse].[DaysInAdvance] "
                sSQL += ", [WMS_Warehouse].[CutOffTime] "
                sSQL += ", [WMS_Warehouse].[AutoCreateCrossDockOrders] "
                ' The image and GUID columns are optional so that ordinary reads do not load image
                ' bytes; callers that pass bGetImage here must pass it to the mapper as well.
                If bGetImage Then
                    sSQL += ", [WMS_Warehouse].[WarehouseImage] "
                End If
                If bGetGUID Then sSQL += ", [WMS_Warehouse].[GUID] "
                sSQL += " FROM [WMS_Warehouse] "
                ' The language filter sits in the ON clause rather than in a WHERE, so a warehouse
                ' with no ML row for the current language still appears, with NULL ML columns,
                ' instead of being dropped.
                sSQL += " LEFT JOIN [WMS_Warehouse_ML] ON ([WMS_Warehouse_ML].[WMS_WarehouseID] = [WMS_Warehouse].[ID]" &
                        " AND [WMS_Warehouse_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
                sSQL += ") AS [WMS_Warehouse] "
                ' sCondition is appended as given, and an empty string returns every warehouse.
                ' Example: ' WHERE [ID] = 5' yields '... ) AS [WMS_Warehouse]  WHERE [ID] = 5'.
                sSQL += sCondition

            Catch ex As Exception
                ' sSQL is not reset in this handler, so the text built up to the failure is what
                ' gets returned.
                .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End With
        Return sSQL
    End Function

    ''' <summary>_WMS_WarehouseGUID</summary>
    Public Shared Function GetSQL_WMS_WarehouseGUID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal sCondition As String = "", Optional bGetImage As Boolean = False) As String
        ' Same select with the GUID column switched on; bGetImage still controls whether the image
        ' column is included.
        Return clsWarehouse.GetSQL_WMS_Warehouse(typConnection, sCondition, bGetImage, True)
    End Function

    Public Shared Function GetWarehouseGUID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sCondition As String) As List(Of Guid)
        Dim sSQL As String = String.Empty
        Dim lstGuid As List(Of Guid) = New List(Of Guid)
        Try
            With typConnection
                Dim dbInterface As IDatabaseInterface = .dbcConnector
                ' Reads GUIDs straight from WMS_Warehouse without the ML join, so sCondition must
                ' refer to the table's own columns. With an empty condition it returns the GUID of
                ' every row, and the sync insert seeds the table only when this list comes back
                ' empty.
                sSQL = "SELECT "
                sSQL += " [WMS_Warehouse].[GUID] "
                sSQL += " FROM [WMS_Warehouse] "
                sSQL += sCondition
                Dim dtsDataset As DataSet = dbInterface.GetDataSet(sSQL)
                If dbInterface.DatasetIsEmpty(dtsDataset) = LANTAVIA.Enums.TrueFalseErrorType.False AndAlso dtsDataset.Tables.Count > 0 AndAlso dtsDataset.Tables(0).Rows.Count > 0 Then
                    For Each drRow As DataRow In dtsDataset.Tables(0).Rows
                        ' Guid.Parse throws on a NULL, which ToString gives as empty text, or on a
                        ' malformed value; the catch then returns the GUIDs parsed so far.
                        lstGuid.Add(Guid.Parse(drRow("GUID").ToString))
                    Next
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstGuid
    End Function

    Public Shared Function GetWarehousesWithGUID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sCondition As String) As DataSet
        Dim dts As DataSet = New DataSet
        Try
            With typConnection
                Dim dbInterface As IDatabaseInterface = .dbcConnector
                Dim chlHandler As CentralHandlerLibrary.Handler = .chlHandler

                Dim sSQL As String = String.Empty
                ' Returns the raw DataSet of the select that includes the GUID column, without the
                ' image, for callers that read the rows themselves.
                sSQL = GetSQL_WMS_WarehouseGUID(typConnection, sCondition)
                dts = dbInterface.GetDataSet(sSQL)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dts
    End Function

#End Region

#Region "GetDetails"
    ''' <summary>
    ''' Resolves a warehouse from an ID, a code or a description and, on a unique match, writes all
    ''' three back through the ByRef arguments. eSearchField.ID queries the table directly; Code or
    ''' Description go through a derived table limited to TOP 2, so an ambiguous match shows up
    ''' without reading every row. sSearch1 and sSearch2 add optional filters, and a security
    ''' restriction can limit the warehouses searched. No match, more than one match or an error
    ''' returns False and leaves the ByRef values unchanged.
    ''' </summary>
    Public Overloads Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements IGetDetails.GetDetails
        Dim sSQL As String
        Try
            With chlHandler
                sSQL = ""
                ' TOP 2 is placed outside the derived table, so the Code or Description filter and
                ' the filters below apply before the limit.
                If eSearch <> eSearchField.ID Then sSQL += " SELECT TOP 2 * FROM ("
                sSQL += " SELECT "
                sSQL += "  [WMS_Warehouse].[ID], "
                ' No comma is added between these two fragments or before SingleBinProduct, so
                ' each GenerateMLFieldStatement result must carry its own trailing separator.
                sSQL += chlHandler.GenerateMLFieldStatement("Code", "WMS_Warehouse", "WMS_Warehouse_ML", "")
                sSQL += chlHandler.GenerateMLFieldStatement("Description", "WMS_Warehouse", "WMS_Warehouse_ML", "")
                sSQL += " [WMS_Warehouse].[SingleBinProduct] "
                sSQL += ", [WMS_Warehouse].[UseCycleCounting] "
                sSQL += " FROM [WMS_Warehouse] "
                sSQL += " LEFT JOIN [WMS_Warehouse_ML] ON [WMS_Warehouse_ML].[WMS_WarehouseID] = [WMS_Warehouse].[ID]" &
                        " AND [WMS_Warehouse_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

                ' The ID search is not wrapped and gets none of the extra filters below, including
                ' the warehouse restriction.
                If eSearch = eSearchField.ID Then
                    sSQL += " WHERE [WMS_Warehouse].[ID] = " & lID
                Else
                    sSQL += " ) As [WMS_Warehouse] "
                    sSQL += " WHERE "

                    Select Case eSearch
                        Case eSearchField.Code
                            ' The outer WHERE compares against the Code or Description column
                            ' produced by GenerateMLFieldStatement, not against a column prefixed
                            ' with the base table.
                            sSQL += " Code = " & .DatabaseObject.Str2SQL(sCode)
                        Case eSearchField.Description
                            sSQL += " Description = " & .DatabaseObject.Str2SQL(sDescription)
                    End Select

                    ' sSearch1 is read as a number: any value above 0, such as '1' or '5', limits
                    ' the search to single-bin warehouses, while '' or '0' adds nothing. sSearch2
                    ' must be exactly 1 to limit the search to cycle-counting warehouses.
                    If Val(sSearch1) > 0 Then
                        sSQL += " AND SingleBinProduct = " & 1
                    End If

                    If Val(sSearch2) = 1 Then
                        sSQL += " AND UseCycleCounting = " & 1
                    End If

                    ' RestrictedWarehousesList is joined with commas into an IN list; for example,
                    ' IDs 3 and 8 give ' AND ID IN(3,8)'.
                    If .SecurityObject.RestrictToWarehouses Then sSQL += " AND ID IN(" & String.Join(",", .SecurityObject.RestrictedWarehousesList) & ")"

                End If
                Dim dtsDetails As DataSet = .DatabaseObject.GetDataSet(sSQL)

                Select Case .DatabaseObject.DatasetIsEmpty(dtsDetails)
                    Case TrueFalseErrorType.Error
                        .Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        Return False
                    Case TrueFalseErrorType.False
                        ' Two rows mean the code or description is not unique within the filters,
                        ' so nothing is written back and the lookup fails.
                        If dtsDetails.Tables(0).Rows.Count > 1 Then Return False
                        sCode = dtsDetails.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsDetails.Tables(0).Rows(0).Item("Description")
                        lID = dtsDetails.Tables(0).Rows(0).Item("ID")
                        Return True
                End Select
            End With
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

#Region "Generate where Clause"
    ''' <summary>
    ''' Returns a fragment to append to a caller's WHERE text that limits rows to one warehouse, or
    ''' to that warehouse and its active direct children. sWhere is examined only to decide whether
    ''' a leading AND is needed and is not part of the result. A lWarehouseID of 0 or less returns
    ''' an empty string, and the caller's query must have a WarehouseID column.
    ''' </summary>
    Public Shared Function WarehouseGenerateWhere(ByVal lWarehouseID As Long, ByVal sWhere As String, ByVal Mode As enumFormOpeningMode, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sWarehouseWhere As String = ""
        Try
            Dim lstLongs As New List(Of Long)
            Dim ParentChildRecordsAlreadyIncluded As Boolean = False
            If lWarehouseID > 0 Then
                If sWhere <> "" Then sWarehouseWhere += " AND "
                ' Children are used only when the client preference
                ' PARENT_CHILD_WAREHOUSE_FUNCTIONALITY holds the Yes ID. Their IDs come from the
                ' shared cache, so the database is queried only the first time a warehouse ID is
                ' seen.
                If clsClientPreferences.GetClientPrefDefaultID("PARENT_CHILD_WAREHOUSE_FUNCTIONALITY", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    lstLongs = _dicChildWarehouseCache.GetOrAdd(lWarehouseID, Function(skey) IncludeChildWarehouseRecords(lWarehouseID, typConnection))
                    ' In enumFindorShowAll mode, or when the warehouse has no active children, the
                    ' plain equality below is used instead. Example: warehouse 3 with children 7
                    ' and 9, sWhere 'Active = 1' and another mode give ' AND  WarehouseID IN (3 ,
                    ' 7 , 9 )'; the same case with an empty sWhere gives ' WarehouseID IN (3 , 7 ,
                    ' 9 )'.
                    If lstLongs.Count > 0 And Not Mode = enumFormOpeningMode.enumFindorShowAll Then
                        sWarehouseWhere += " WarehouseID IN (" & lWarehouseID & " , " & String.Join(" , ", lstLongs.ToArray) & " )"
                        ParentChildRecordsAlreadyIncluded = True
                    End If
                End If
                ' The flag keeps the two forms exclusive, so the fragment never holds both the IN
                ' list and the equality.
                If Not ParentChildRecordsAlreadyIncluded Then sWarehouseWhere += " WarehouseID = " & lWarehouseID
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sWarehouseWhere
    End Function

    Private Shared Function IncludeChildWarehouseRecords(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)
        Dim dtsDataset As DataSet
        Dim sSQL As String = ""
        Dim lstData As New List(Of Long)
        Try
            ' Finds active warehouses whose ParentWarehouseID is the given ID, one level only, so
            ' grandchildren are not returned; ID > 0 excludes rows with a zero or negative ID. An
            ' error is reported and the dbcConnector error is cleared, and the empty list returned
            ' is then cached by GetOrAdd like a real result.
            sSQL = "SELECT ID AS WarehouseID FROM [WMS_Warehouse] " & vbNewLine
            sSQL += "Where ID > 0 AND ParentWarehouseID = " & lWarehouseID & vbNewLine
            sSQL += "AND Active = 1"
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                Case TrueFalseErrorType.False
                    For Each drRows As DataRowView In dtsDataset.Tables(0).DefaultView()
                        ' Val returns a Double, which is converted to Long as it is added to the
                        ' list.
                        lstData.Add(Val(drRows.Item("WarehouseID").ToString))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstData
    End Function


#End Region

#Region "Common check Box functions for Hide ZeroLines"
    ''' <summary>
    ''' Sets up the hide-zero-lines check box from the WMS_GEN_DEFAULTS entry HIDE_ZERO_LINES. The
    ''' box is shown only when that default's value equals the Yes ID, and it is ticked only when
    ''' its hide value is also set, the form is not in stock order mode and the system type is WMS;
    ''' otherwise a visible box keeps its current Checked state. When the default is not Yes, the
    ''' box is hidden and unticked, so chkHideZeroLinesGenerateWhere then adds nothing.
    ''' </summary>
    Public Shared Sub chkHideZeroLinesInitialise(ByVal typDefault As clsDefaultValueVar, ByRef chkHideZeroLines As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox, ByVal eSystemType As e_SystemType, ByVal bIsStockOrderMode As Boolean, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' typDefault is ByVal, so a clsDefaultValueVar created here lasts only for this call
            ' and the caller's variable stays Nothing; a caller that passes its own instance
            ' avoids building one on each call.
            If typDefault Is Nothing Then typDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            If typDefault.GetValue_DefaultValue("HIDE_ZERO_LINES") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID) Then
                chkHideZeroLines.Visible = True
                If typDefault.GetValue_HideValue("HIDE_ZERO_LINES") _
                    AndAlso (Not bIsStockOrderMode And eSystemType = e_SystemType.SystemType_WMS) Then
                    chkHideZeroLines.Checked = True
                End If
            Else
                chkHideZeroLines.Visible = False
                chkHideZeroLines.Checked = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a fragment that drops rows whose four quantities are all zero when the box is
    ''' ticked, and an empty string otherwise; as with WarehouseGenerateWhere, sWhere only decides
    ''' the leading AND. Example: SOHQty 0, CommittedQty 0, OnOrderQty 5 and InTransitQty 0 keep the
    ''' row, because the NOT applies to the whole conjunction. The caller's query must expose all
    ''' four columns.
    ''' </summary>
    Public Shared Function chkHideZeroLinesGenerateWhere(ByVal chkHideZeroLines As LANTAVIA_DX_Controls.LANTAVIA_DX_Checkbox, ByVal sWhere As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sHideZeroLinesWhere As String = ""
        Try
            If chkHideZeroLines.Checked Then
                If sWhere <> "" Then sHideZeroLinesWhere += " AND "
                sHideZeroLinesWhere += " NOT (SOHQty = 0 AND CommittedQty = 0 AND OnOrderQty = 0 AND InTransitQty = 0)  "
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sHideZeroLinesWhere
    End Function

#End Region

    ''' <summary>
    ''' Writes each row's AllocationSequence back to its warehouse, one UPDATE per DataRowView,
    ''' inside a transaction this method always opens itself; there is no option to join a caller's
    ''' transaction. The first failed update stops the loop and everything is rolled back, so the
    ''' sequence is saved for all rows or for none. The view must expose ID and AllocationSequence
    ''' columns, whose values go into the SQL as their text.
    ''' </summary>
    Public Shared Function UpdateAllocationSequence(ByVal dtvLines As DataView, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bCont As Boolean
        Dim sSQL As String
        Try
            With typConnection
                sSQL = ""
                ' If BeginTransaction fails, bCont is False, so the loop and the commit are
                ' skipped and the rollback branch below still runs.
                bCont = .dbcConnector.BeginTransaction
                If bCont Then
                    For Each drRowView As DataRowView In dtvLines
                        sSQL = "UPDATE WMS_Warehouse SET AllocationSequence = " & drRowView.Item("AllocationSequence")
                        sSQL &= " WHERE ID = " & drRowView.Item("ID")
                        bCont = .dbcConnector.ExecTransaction(sSQL)
                        If Not bCont Then Exit For
                    Next
                End If
                If bCont Then
                    bCont = .dbcConnector.CommitTransaction
                End If
                If Not bCont Then
                    .dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
            Return bCont
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' get the LANTAVIA warehouse Code from EDI warehouse code
    ''' </summary>
    Public Shared Function GetLANTAVIAWarehouseCode(ByVal sEDI_CustomerWarehouseCode As String, ByVal lPrincipalID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturnLANTAVIAWarehouseCode As String = ""
        Try
            Dim sLANTAVIAWarehouseCode As String = ""
            ' Maps an EDI warehouse code to the Code of a warehouse in WMS_Warehouse. The PARAM
            ' table is aliased EDI_WAREHOUSECODE_MAPPING and filtered to that PARAM value, with
            ' TextField1 matched against the EDI code, NumField2 against the principal and
            ' NumField1 joined to the warehouse ID. Among active matches the highest mapping ID
            ' wins. No match returns an empty string, and so does a mapping whose warehouse row is
            ' missing, because the LEFT JOIN then gives NULL, which ToString turns into empty
            ' text.
            Dim sSQL As String = "SELECT TOP 1 WMS_Warehouse.CODE AS LANTAVIAWarehouseCode FROM PARAM EDI_WAREHOUSECODE_MAPPING " & vbNewLine
            sSQL += " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = EDI_WAREHOUSECODE_MAPPING.NumField1 " & vbNewLine
            sSQL += " WHERE EDI_WAREHOUSECODE_MAPPING.[PARAM] = 'EDI_WAREHOUSECODE_MAPPING' " & vbNewLine
            sSQL += " AND EDI_WAREHOUSECODE_MAPPING.TextField1 =  " & typConnection.dbcConnector.Str2SQL(sEDI_CustomerWarehouseCode) & vbNewLine
            sSQL += " AND EDI_WAREHOUSECODE_MAPPING.NumField2 = " & lPrincipalID & vbNewLine
            sSQL += " AND EDI_WAREHOUSECODE_MAPPING.Active = " & 1 & vbNewLine
            sSQL += " ORDER BY EDI_WAREHOUSECODE_MAPPING.ID DESC"
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    sLANTAVIAWarehouseCode = dtsDataset.Tables(0).Rows(0).Item("LANTAVIAWarehouseCode").ToString
            End Select
            sReturnLANTAVIAWarehouseCode = sLANTAVIAWarehouseCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnLANTAVIAWarehouseCode

    End Function

    ''' <summary>
    ''' Return PrincipalWarehouseCode for a Principal and LANTAVIA Warehouse
    ''' </summary>
    Public Shared Function GetPrincipalWarehouseCode(ByVal lLANTAVIAWarehouseID As Long, ByVal lPrincipalID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sReturnPrincipalWarehouseCode As String = ""
        Try
            ' Reverse of the EDI lookup above: finds the TextField1 code that a principal uses for
            ' one of the warehouses in WMS_Warehouse. Rows with the higher FlagField1 sort first
            ' and the newest mapping breaks ties, so a flagged mapping is chosen over a newer
            ' unflagged one.
            Dim sSQL As String = "SELECT TOP 1 EDI_WAREHOUSECODE_MAPPING.TextField1 AS PrincipalWarehouseCode FROM PARAM EDI_WAREHOUSECODE_MAPPING " & vbNewLine
            sSQL += " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = EDI_WAREHOUSECODE_MAPPING.NumField1 " & vbNewLine
            sSQL += " WHERE EDI_WAREHOUSECODE_MAPPING.[PARAM] = 'EDI_WAREHOUSECODE_MAPPING' " & vbNewLine
            sSQL += " AND WMS_Warehouse.ID =  " & lLANTAVIAWarehouseID & vbNewLine
            sSQL += " AND EDI_WAREHOUSECODE_MAPPING.NumField2 = " & lPrincipalID & vbNewLine
            sSQL += " AND EDI_WAREHOUSECODE_MAPPING.Active = " & 1 & vbNewLine
            sSQL += " ORDER BY EDI_WAREHOUSECODE_MAPPING.FlagField1 DESC, EDI_WAREHOUSECODE_MAPPING.ID DESC"
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    sReturnPrincipalWarehouseCode = dtsDataset.Tables(0).Rows(0).Item("PrincipalWarehouseCode").ToString
            End Select
            ' With no mapping, the warehouse's own Code is returned, read header-only and without
            ' the image. Example: warehouse 12 with no mapping for principal 4 returns warehouse
            ' 12's Code; if the warehouse does not exist either, whatever Code the blank entity
            ' holds is returned.
            If sReturnPrincipalWarehouseCode.Trim = "" Then
                sReturnPrincipalWarehouseCode = GetWarehouse(typConnection, lLANTAVIAWarehouseID, True, False).Code
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnPrincipalWarehouseCode
    End Function


    ''' <summary>
    ''' Return True if SenderReceiver is on another Warehouse (same branch)  (used during save of Sender / Receiver)
    ''' </summary>
    Public Shared Function IsSenderReceiverOnOtherWarehouse(ByVal lSenderReceiverID As Long, ByVal lExceptWarehouseID As Long, ByRef sOtherWarehouse As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' Looks for any warehouse other than lExceptWarehouseID that already uses the
            ' sender/receiver; on a match, sOtherWarehouse receives that warehouse's Code. Errors
            ' and exceptions also return True, so a failed check reads the same as a clash, and
            ' sOtherWarehouse is then left unchanged.
            Dim sSQL As String = " SELECT TOP 1 ID, Code FROM WMS_Warehouse WHERE SenderReceiverID = " & lSenderReceiverID & " AND ID <> " & lExceptWarehouseID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    sOtherWarehouse = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    Return True
                ' Case Else covers the empty result, which is the only outcome that returns False.
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Return True if SenderReceiver is linked to a Warehouse (used to determine warehouse up during save of Sender / Receiver)
    ''' </summary>
    Public Shared Function IsSenderReceiverLinkedToWarehouse(ByVal lSenderReceiverID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' An ID of 0 is answered False without a query; any other ID gives True when at least
            ' one warehouse row uses it, and errors give True as well.
            If lSenderReceiverID = 0 Then Return False
            Dim sSQL As String = " SELECT TOP 1 ID, Code FROM WMS_Warehouse WHERE SenderReceiverID = " & lSenderReceiverID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Check if the entered prefix is already used by another warehouse, if it is return the warehouse code which uses the prefix
    ''' </summary>
    Public Shared Function SharedOrderPrefix_Warehouse(ByVal lWarehouseID As Long, ByVal sPrefix As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sSharedWarehouseCode As String = ""
        Try

            ' Only active warehouses other than lWarehouseID count. When several share the prefix,
            ' ORDER BY Code with TOP 1 returns the first in sort order, for example A01 before
            ' B02; Item(0) is that Code, and an empty string means the prefix is not in use
            ' elsewhere.
            Dim sSQL As String = " SELECT TOP 1 Code FROM WMS_Warehouse WHERE Active = 1 AND OrderNumberPrefix = " & typConnection.dbcConnector.Str2SQL(sPrefix)
            sSQL += " AND ID <> " & lWarehouseID
            sSQL += " ORDER BY Code "
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    sSharedWarehouseCode = dtsDataset.Tables(0).Rows(0).Item(0)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSharedWarehouseCode
    End Function

    ''' <summary>
    ''' Return the Warehouse Order Number Prefix if in use else return blank 
    ''' </summary>
    Public Shared Function GetOrderNumberPrefix_IfUsed(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
        Dim sOrderNumberPrefix As String = ""
        Try
            ' Three cases give an empty result: an ID of 0 or less, a
            ' USE_WAREHOUSE_ORDER_NUMBER_PREFIX default that is not the Yes ID, or a warehouse
            ' with no prefix.
            If lWarehouseID <= 0 Then Return sOrderNumberPrefix
            ' The defaults object is created once and shared with
            ' GetOrderNumberPrefixForUser_IfUsed through _typWarehouseDefaults.
            If IsNothing(_typWarehouseDefaults) Then _typWarehouseDefaults = New clsDefaultValueVar(typConnection, "WAREHOUSE")
            ' Val makes the stored default numeric so that it can be compared with the Yes ID
            ' returned by clsYesNoVar.
            If Val(_typWarehouseDefaults.GetValue("USE_WAREHOUSE_ORDER_NUMBER_PREFIX", 1)) <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID) Then Return sOrderNumberPrefix

            Dim sSQL As String = " SELECT TOP 1 OrderNumberPrefix FROM WMS_Warehouse "
            sSQL += " WHERE ID = " & lWarehouseID
            ' In SQL, NULL > '' is not true and '' > '' is false, so a warehouse with a NULL or
            ' empty prefix returns no row.
            sSQL += " AND OrderNumberPrefix > ''"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' The value is trimmed before it is returned, so ' NW ' comes back as 'NW'.
                    sOrderNumberPrefix = dtsDataset.Tables(0).Rows(0).Item("OrderNumberPrefix").Trim

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOrderNumberPrefix
    End Function


    ''' <summary>
    ''' Return the Default Warehouse Order Number Prefix if in use else return blank 
    ''' </summary>
    Public Shared Function GetOrderNumberPrefixForUser_IfUsed(ByVal lUserID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String

        Dim sOrderNumberPrefix As String = ""
        Try
            ' Same rules as GetOrderNumberPrefix_IfUsed, but keyed by user: the result is the
            ' prefix of the user's DefaultWarehouseID. The INNER JOIN gives no row when the user
            ' has no default warehouse or it does not exist, and <> '' excludes NULL and empty
            ' prefixes, so each of these cases returns an empty string.
            If lUserID <= 0 Then Return sOrderNumberPrefix
            If IsNothing(_typWarehouseDefaults) Then _typWarehouseDefaults = New clsDefaultValueVar(typConnection, "WAREHOUSE")
            If Val(_typWarehouseDefaults.GetValue("USE_WAREHOUSE_ORDER_NUMBER_PREFIX", 1)) <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID) Then Return sOrderNumberPrefix
            Dim sSQL As String = " SELECT WMS_Warehouse.OrderNumberPrefix "
            sSQL += " FROM [User] "
            sSQL += " INNER JOIN WMS_Warehouse  ON WMS_Warehouse.ID = [User].DefaultWarehouseID "
            sSQL += " WHERE [User].ID = " & lUserID
            sSQL += " AND WMS_Warehouse.OrderNumberPrefix <> ''"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    sOrderNumberPrefix = dtsDataset.Tables(0).Rows(0).Item("OrderNumberPrefix").Trim
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sOrderNumberPrefix
    End Function

End Class
