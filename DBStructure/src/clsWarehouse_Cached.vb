''' <summary>
''' Keeps process-wide caches of warehouse entities, filled on the first lookup and served from
''' memory afterwards. Three shared Hashtables are keyed by warehouse ID, bin location ID and depot
''' ID. The bin table stores only a warehouse ID and resolves it through GetWarehouse, so those
''' lookups share the warehouse-ID cache. The depot table holds its own entities. Entries never
''' expire until Reset clears all three tables.
''' </summary>
Public Class clsWarehouse_Cached

#Region "Cache - Code"

    ''' <summary>
    ''' Keys are the string form of Long IDs, for example 15 becomes "15". Values are warehouse
    ''' entities, except in _hstWarehouse_ByBin, where they are Long warehouse IDs.
    ''' </summary>
    Private Shared _hstWarehouse As New Hashtable
    Private Shared _hstWarehouse_ByBin As New Hashtable
    Private Shared _hstWarehouse_ByDepot As New Hashtable


#End Region

#Region "GetWarehouse"

    Public Shared Function GetWarehouse(ByVal lWarehouseID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_Warehouse

        GetWarehouse = New LANTAVIA.Entities.cls_WMS_Warehouse()

        Try

            Dim sID As String = ""
            ' An ID of 0 returns the empty entity created above without querying the database or
            ' touching the cache.
            If lWarehouseID = 0 Then Exit Function
            sID = lWarehouseID

            ' On a miss the warehouse is loaded once and stored under its ID. Later calls with the
            ' same ID return the stored entry without a query.
            If IsNothing(_hstWarehouse(sID)) Then
                GetWarehouse = clsWarehouse.GetWarehouse(typConnection, lWarehouseID, True, False)
                _hstWarehouse(sID) = GetWarehouse
            Else
                GetWarehouse = CType(_hstWarehouse(sID), LANTAVIA.Entities.cls_WMS_Warehouse)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetWarehouse_ByBinLocation(ByVal lBinLocationID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_Warehouse
        GetWarehouse_ByBinLocation = New LANTAVIA.Entities.cls_WMS_Warehouse()

        Try
            Dim sBin As String = ""
            If lBinLocationID = 0 Then Exit Function
            sBin = lBinLocationID

            If IsNothing(_hstWarehouse_ByBin(sBin)) Then
                ' The bin is read from the database only on the first lookup, and only its
                ' WarehouseID is kept. For example, bin 900 in warehouse 15 stores ("900", 15),
                ' and the entity itself is then fetched or cached under "15" by GetWarehouse.
                Dim lWarehouseID As Long = clsBinLocation.GetWMS_BinLocation(lBinLocationID, typConnection, True).WarehouseID
                _hstWarehouse_ByBin(sBin) = lWarehouseID
                GetWarehouse_ByBinLocation = GetWarehouse(lWarehouseID, typConnection)
            Else
                ' A cached bin skips the bin query but still goes through GetWarehouse, so it uses
                ' whatever the warehouse cache currently holds.
                Dim lWarehouseID As Long = CType(_hstWarehouse_ByBin(sBin), Long)
                GetWarehouse_ByBinLocation = GetWarehouse(lWarehouseID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetWarehouse_ByDepot(ByVal lDepotID As Long, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Entities.cls_WMS_Warehouse

        GetWarehouse_ByDepot = New LANTAVIA.Entities.cls_WMS_Warehouse

        Try

            Dim sCode As String = ""
            If lDepotID = 0 Then Exit Function
            sCode = lDepotID

            If IsNothing(_hstWarehouse_ByDepot(sCode)) Then
                ' Looks the warehouse up by DepotID and stores the result only in the depot table.
                ' The same warehouse can therefore be held both here and in _hstWarehouse.
                Dim sSQL As String = " WHERE DepotID = " & lDepotID.ToString
                GetWarehouse_ByDepot = clsWarehouse.GetWarehouse(typConnection, sSQL, True, False)
                _hstWarehouse_ByDepot(sCode) = GetWarehouse_ByDepot
            Else
                GetWarehouse_ByDepot = CType(_hstWarehouse_ByDepot(sCode), LANTAVIA.Entities.cls_WMS_Warehouse)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Clear Cache"

    ''' <summary>
    ''' Empties all three caches, so the next lookups read the database again. Changes made to
    ''' warehouses, bins or depots are not reflected in cached entries until this runs.
    ''' </summary>
    Public Shared Function Reset(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            _hstWarehouse.Clear()
            _hstWarehouse_ByBin.Clear()
            _hstWarehouse_ByDepot.Clear()


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
