' Commits queued pick data into live records: one routine turns staged stock movement pick rows
' into a stock movement update, and the other replays a bulk pick slip's staged batch lines
' against the sales orders on that slip. Both routines read their staging rows using the queue
' entry's ReferenceID, check the current status, and then write the real records. They delete the
' staging rows only when the writes succeed. Failures are reported through the connection's error
' handler and returned as False. The bulk slip routine does its writes inside one database
' transaction, and after that commits it adds short-picked orders to a caller-supplied repricing
' list.
Imports LANTAVIA.Entities
Imports System.Reflection
Imports System.Text
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities.Commands
Imports CommonLibrary
Imports Renci.SshNet

Partial Public Class clsServerQueue

    ''' <summary>
    ''' Builds a stock movement from the staged pick header and batch rows for the movement whose ID
    ''' is the queue ReferenceID, then saves it with clsStockMovement.UpdateStockMovement. Returns
    ''' True only when that update succeeds, and only then are both staging tables cleared for the
    ''' movement. Action 42 also sets the status and passes picked as True; action 43 also copies
    ''' the picked and put-away SOH quantities onto each batch.
    ''' </summary>
    Private Shared Function ProcessStockMovementPick(ByVal typServerQueue As LANTAVIA.Entities.cls_ServerQueue _
                                             , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try

            Dim llID As Long = typServerQueue.ReferenceID
            Dim lstProductBatchList As New List(Of cls_WMS_ProductBatch)

            Dim strSQL As New StringBuilder
            strSQL.AppendLine("SELECT ServerStockMovementPick.*")
            strSQL.AppendLine(", StockMovement.StatusID, StockMovement.PrincipalID, StockMovement.FromWarehouseID, StockMovement.ToWarehouseID")
            strSQL.AppendLine(" FROM ServerStockMovementPick ")
            strSQL.AppendLine("INNER JOIN StockMovement ON StockMovement.ID = ServerStockMovementPick.StockMovementID ")
            ' The join brings the header's status, principal and from/to warehouses alongside the
            ' staged pick row; the principal and from-warehouse are used later to match source
            ' bins.
            strSQL.AppendLine("WHERE ServerStockMovementPick.StockMovementID = " & llID)

            Dim dsStockMovement As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            ' An Error result is logged and aborts. An empty result aborts only for actions 42 and
            ' 43.
            If typConnection.dbcConnector.DatasetIsEmpty(dsStockMovement) = LANTAVIA.Enums.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf typConnection.dbcConnector.DatasetIsEmpty(dsStockMovement) = LANTAVIA.Enums.TrueFalseErrorType.True Then
                If typServerQueue.ActionEnum = 42 OrElse typServerQueue.ActionEnum = 43 Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception("Unable to find header pick information for Stock Movement ID " & llID), MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            ' Only the first row is read. The status, principal and warehouse values come from the
            ' StockMovement side of the join.
            Dim drStockMovementRow As DataRow = dsStockMovement.Tables(0).Rows(0)
            Dim typCurrentStatusType As Integer
            ' For action 42 the stored StatusID is mapped back to its enum. Enum 2 is the value
            ' this method assigns on a picked save, so a movement already at 2 is rejected rather
            ' than picked a second time.
            If typServerQueue.ActionEnum = 42 Then
                typCurrentStatusType = clsParamVar.GetEnum(typConnection, "STOCK_MOVEMENT_STATUS", CType(drStockMovementRow("StatusID"), Long), 4, False)
                If typCurrentStatusType = 2 Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception("Unable pick Stock Movement ID " & llID & " as it has already been picked"), MsgBoxStyle.Critical)
                    Return False
                End If
            End If

            ' The entity is reloaded through clsStockMovement rather than built from the dataset,
            ' and an ID of zero or less is treated as not found.
            Dim typStockMovement As LANTAVIA.Entities.cls_StockMovement = clsStockMovement.GetStockMovement(llID, typConnection)
            If typStockMovement.ID <= 0 Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception($"Unable to pick stock movement {llID}: Could not find header "), MsgBoxStyle.Critical)
                Return False

            End If

            ' Both the movement date and the last-updated stamp take the processing time, not the
            ' time the pick was staged.
            typStockMovement.StockMovementDate = Date.Now
            typStockMovement.LastUpdated = Date.Now

            ' blnPicked drives the status change here and is also passed to UpdateStockMovement.
            Dim blnPicked As Boolean = typServerQueue.ActionEnum = 42
            If blnPicked Then
                typStockMovement.StatusID = clsParamVar.GetID(typConnection, "STOCK_MOVEMENT_STATUS", 2, ReturnTypes.NumField1, False)
            End If

            ' The builder is reused for the batch query, which returns one row per staged batch.
            ' The source bin's SOH comes through a LEFT JOIN, so a bin with no match gives SOHQty
            ' 0 rather than dropping the row.
            strSQL.Clear()
            strSQL.AppendLine(" SELECT ServerStockMovementPickBatches.*, ")
            strSQL.AppendLine("ISNULL(WMS_ProdWHBatchBin.SOHQty, 0) As SOHQty ")
            strSQL.AppendLine(" FROM ServerStockMovementPickBatches ")
            strSQL.AppendLine(" INNER JOIN ServerStockMovementPick On ServerStockMovementPickBatches.StockMovementID = ServerStockMovementPickBatches.StockMovementID  ")
            strSQL.AppendLine(" INNER JOIN StockMovementLine ON ServerStockMovementPickBatches.StockMovementLineID = StockMovementLine.ID AND StockMovementLine.StockMovementID = ServerStockMovementPick.StockMovementID ")
            strSQL.AppendLine(" LEFT JOIN WMS_ProdWHBatchBin ON WMS_ProdWHBatchBin.ID = ServerStockMovementPickBatches.FromProdWHBatchBinID ")
            ' The bin must match the header's principal and from-warehouse, plus the same product,
            ' batch, dates and grade. When the staged ProductID is null or 0, the movement line's
            ' product is used instead. Null dates compare as equal through the 1900-01-01
            ' placeholder.
            strSQL.AppendLine(" AND (WMS_ProdWHBatchBin.PrincipalID = " & drStockMovementRow("PrincipalID"))
            strSQL.AppendLine(" AND WMS_ProdWHBatchBin.ProductID =  (CASE WHEN ISNULL(ServerStockMovementPickBatches.ProductID,0)= 0 Then StockMovementLine.ProductID Else ServerStockMovementPickBatches.ProductID End)")
            strSQL.AppendLine(" And WMS_ProdWHBatchBin.WarehouseID = " & drStockMovementRow("FromWarehouseID"))
            strSQL.AppendLine(" And WMS_ProdWHBatchBin.Serial_Batch = ServerStockMovementPickBatches.SerialBatch")
            strSQL.AppendLine(" And ISNULL(WMS_ProdWHBatchBin.UseByDate ,'1900-01-01') =  ISNULL(ServerStockMovementPickBatches.UseByDate, '1900-01-01')")
            strSQL.AppendLine(" AND ISNULL(WMS_ProdWHBatchBin.MfgDate ,'1900-01-01') =  ISNULL(ServerStockMovementPickBatches.MfgDate, '1900-01-01') ")
            strSQL.AppendLine(" AND WMS_ProdWHBatchBin.GradeID = ServerStockMovementPickBatches.GradeID) ")
            strSQL.AppendLine(" WHERE ServerStockMovementPickBatches.StockMovementID = " & llID)
            ' Ordering by StockMovementLineID keeps each line's batches together, which lets the
            ' loop below load each line once.
            strSQL.AppendLine(" ORDER BY ServerStockMovementPickBatches.StockMovementLineID, ServerStockMovementPickBatches.ID ")

            Dim dsBatchDetailLineList As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            Dim dvBatchDetailLineList As DataView

            ' An error is logged and returns False. An empty batch list returns False without
            ' logging, and the staging rows remain.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsBatchDetailLineList)
                Case LANTAVIA.Enums.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case LANTAVIA.Enums.TrueFalseErrorType.True
                    Return False
                Case Else
                    dvBatchDetailLineList = New DataView(dsBatchDetailLineList.Tables(0))
            End Select

            Dim lstStockMovementLineList As New List(Of LANTAVIA.Entities.cls_StockMovementLine)
            ' The movement's lines start as an empty array, so only lines that have staged batches
            ' are sent to the update.
            typStockMovement.StockMovementLines = lstStockMovementLineList.ToArray

            ' Starting at 0 makes the first row load its line, for any non-zero line ID.
            Dim llCurrentStockMovementLineID As Long = 0
            Dim typCurrentStockMovementLine As LANTAVIA.Entities.cls_StockMovementLine = Nothing
            For Each typBatchDetailLine As DataRow In dsBatchDetailLineList.Tables(0).Rows
                'Add in stock movement lines
                If typBatchDetailLine("StockMovementLineID") <> llCurrentStockMovementLineID Then
                    llCurrentStockMovementLineID = typBatchDetailLine("StockMovementLineID")
                    typCurrentStockMovementLine = clsStockMovementLine.GetStockMovementLine(llCurrentStockMovementLineID, typConnection)
                    clsCommonFunctions.AddLine(Of LANTAVIA.Entities.cls_StockMovementLine)(typStockMovement.StockMovementLines, typCurrentStockMovementLine)
                End If

                Dim llSMLineID As Long = typBatchDetailLine("StockMovementLineID")
                Dim llFromProdWHBatchBinID As Long = typBatchDetailLine("FromProdWHBatchBinID")

                ' Each staged row becomes one batch detail on the current line. Its UOM is taken
                ' from the loaded line, not from the row.
                Dim typBatchDet As New LANTAVIA.Entities.cls_StockMovementBatchDetail
                typBatchDet.FromProdWHBatchBinID = llFromProdWHBatchBinID
                typBatchDet.GradeID = typBatchDetailLine("GradeID")
                ' Null manufacture and use-by dates are left unset on the detail.
                If Not IsDBNull(typBatchDetailLine("MfgDate")) Then
                    Dim dteMfgDate As Date = typBatchDetailLine("MfgDate")
                    typBatchDet.MfgDate = dteMfgDate
                End If
                If Not IsDBNull(typBatchDetailLine("UseByDate")) Then
                    Dim dteUseByDate As Date = typBatchDetailLine("UseByDate")
                    typBatchDet.UseByDate = dteUseByDate
                End If
                typBatchDet.NewGradeID = typBatchDetailLine("NewGradeID")
                typBatchDet.ProductID = typBatchDetailLine("ProductID")
                typBatchDet.SerialBatch = typBatchDetailLine("SerialBatch")
                typBatchDet.SOHQuantity = typBatchDetailLine("SOHQuantity")
                typBatchDet.ToBinLocationID = typBatchDetailLine("ToBinLocationID")
                typBatchDet.TransferQty = typBatchDetailLine("TransferQty")
                typBatchDet._UOMID = typCurrentStockMovementLine.UOMID
                typBatchDet.PackageID = typBatchDetailLine("PackageID")


                ' The source bin record supplies the from-bin location. If no bin is returned, the
                ' field keeps its default.
                Dim typFromBin As LANTAVIA.Entities.cls_WMS_ProdWHBatchBin = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(llFromProdWHBatchBinID, typConnection)
                If typFromBin IsNot Nothing Then typBatchDet._FromBinLocationID = typFromBin.BinLocationID


                ' Only action 43 carries the picked and put-away SOH quantities from staging.
                If typServerQueue.ActionEnum = 43 Then
                    typBatchDet.FromSOHQtyPicked = typBatchDetailLine("FromSOHQtyPicked")
                    typBatchDet.ToSOHQtyPutAway = typBatchDetailLine("ToSOHQtyPutAway")
                End If
                typCurrentStockMovementLine.BatchDetailLines.Add(typBatchDet)
            Next

            ' The assembled movement and the picked flag are handed to UpdateStockMovement, which
            ' does the actual save; the remaining flags are fixed.
            Dim blnUpdated As Boolean = clsStockMovement.UpdateStockMovement(typStockMovement, True, blnPicked, typConnection, False, False)

            ' Staging rows are removed only after a successful update, so a failed entry keeps its
            ' staged data. The delete results are not checked.
            If blnUpdated Then
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockMovementPick WHERE StockMovementID = " & llID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerStockMovementPickBatches WHERE StockMovementID = " & llID)
            End If

            Return blnUpdated
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies a bulk pick slip's staged batch lines to the sales orders on that slip. It first
    ''' clears earlier pick results, then saves each line, then either re-reserves stock (action 45)
    ''' or runs PDA_PickBulkSalesOrder. Returns True with nothing written when the slip's status or
    ''' assignment blocks picking. Returns False on a database failure or exception.
    ''' </summary>
    Private Shared Function ProcessSalesOrderBulkSlip(ByVal typServerQueue As LANTAVIA.Entities.cls_ServerQueue _
                                                 , ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars _
                                                 , ByVal lstRePriceList As List(Of cls_ServerQueue)) As Boolean
        Try
            Dim strSQL As New StringBuilder

            Dim blnUpdated As Boolean
            Dim llBulkPickSlipID As Long = typServerQueue.ReferenceID
            ' The header and the staged batch lines are loaded before the transaction begins.
            Dim typBulkPickSLip As LANTAVIA.Entities.cls_ServerSalesOrderBulkPick = clsServerSalesOrderBulkPick.GetServerSalesOrderBulkPick(llBulkPickSlipID, typConnection)
            Dim lstBulkPickLines As List(Of LANTAVIA.Entities.cls_ServerSalesOrderBulkPickBatches) _
                = clsServerSalesOrderBulkPickBatches.GetServerSalesOrderBulkPickBatchesList(llBulkPickSlipID, typConnection)

            'Check the status is still at a valid stage.
            Dim typBulkPickStatusType As Integer = clsParamVar.GetEnum(typConnection, "SALES_ORDER_PHYSICAL_STATUS", typBulkPickSLip._StatusID _
                                                                    , ReturnTypes.NumField1, False)
            ' Status enums 3 and 4 proceed only when the slip is assigned to the queue entry's
            ' user. Every other case is logged and returns True, unlike the False returned for
            ' database failures.
            Select Case typBulkPickStatusType
                Case 3, 4
                    If typBulkPickSLip._AssignedToID = typServerQueue.UserID Then
                        'Bulk Pick slip is assigned to us, we can therefore proceed.
                    Else
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception("Unable to pick order no " & typBulkPickSLip._SlipNumber & " as it has been assigned to another user."), MsgBoxStyle.Critical)
                        Return True
                    End If
                Case Else
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, New Exception("Unable to pick order no " & typBulkPickSLip._SlipNumber & " as it no longer has a valid status for picking."), MsgBoxStyle.Critical)
                    Return True
            End Select


            ' The BeginTransaction result seeds blnUpdated. Every later write checks it first, so
            ' one failure skips the remaining writes and leads to the rollback below.
            blnUpdated = typConnection.dbcConnector.BeginTransaction

            'Rollback the picked values of the bulk pick slip.
            strSQL.AppendLine("EXEC dbo.[PDA_RollbackSalesOrderBulkSlip] " & llBulkPickSlipID)

            ' Batch detail rows with no ordered quantity but a shipped quantity are deleted. Rows
            ' that have an ordered quantity are kept and zeroed by the next statement.
            strSQL.AppendLine(" DELETE SalesOrderBatchDetail FROM SalesOrderBatchDetail ")
            strSQL.AppendLine(" INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderBatchDetail.SalesOrderID ")
            strSQL.AppendLine(" WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID & " And QtyShipped <> 0 ")
            strSQL.AppendLine(" And SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))
            strSQL.AppendLine(" And SalesOrderBatchDetail.QtyOrdered = 0 ")

            ' Shipped, SOH shipped, picked and bin are reset on the remaining batch details of
            ' eligible orders.
            strSQL.AppendLine("UPDATE SalesOrderBatchDetail SET QtyShipped = 0, SOHQtyShipped = 0, ProdWHBatchBinID = 0")
            strSQL.AppendLine(", QtyPicked = 0 ")
            strSQL.AppendLine(" FROM SalesOrderBatchDetail ")
            strSQL.AppendLine(" INNER JOIN SalesOrder On SalesOrder.ID = SalesOrderBatchDetail.SalesOrderID ")
            strSQL.AppendLine(" WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID & " And (QtyShipped <> 0 Or QtyPicked <> 0) ")
            strSQL.AppendLine(" And SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))

            strSQL.AppendLine(" DELETE SalesOrderPackage FROM SalesOrderPackage ")
            strSQL.AppendLine(" INNER JOIN SalesOrder On SalesOrder.ID = SalesOrderPackage.SalesOrderID ")
            strSQL.AppendLine(" WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID)
            strSQL.AppendLine(" And SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))

            ' Shipped quantity is zeroed. BackOrderQty becomes 0 when the order disallows partial
            ' backorders, and the full ordered quantity otherwise.
            strSQL.AppendLine(" UPDATE SalesOrderLine Set QtyShipped = 0, BackOrderQty = Case When SalesOrder.AllowPartialBackorders = 0 Then")
            strSQL.AppendLine(vbTab & "  0  ")
            strSQL.AppendLine(" ELSE ")
            strSQL.AppendLine("   QtyOrdered ")
            strSQL.AppendLine(" END ")
            strSQL.AppendLine(" FROM SalesOrderLine ")
            strSQL.AppendLine(" INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID ")
            strSQL.AppendLine(" WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID)
            strSQL.AppendLine(" And SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))

            ' The staged ShortPickFlag is copied onto the real slip, along with the queue user and
            ' the time.
            strSQL.AppendLine(" UPDATE SalesOrderBulkSlip SET ShortPickFlag = " & typBulkPickSLip.ShortPickFlag)
            strSQL.AppendLine(", LastUserID = " & typServerQueue.UserID)
            strSQL.AppendLine(", LastUpdated = GetDate() ")
            strSQL.AppendLine(" WHERE ID = " & llBulkPickSlipID)

            If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
            strSQL.Clear()

            'Update the picked values in the batch detail level of the bulk pick slip.
            For Each typLine As LANTAVIA.Entities.cls_ServerSalesOrderBulkPickBatches In lstBulkPickLines
                ' A positive picked quantity forces PickedFlag to 1. Outside action 45, a picked
                ' line ships what was picked, and a flag of -1 is sent as 0. Example: QtyPicked 3
                ' and flag 0 become flag 1 and QtyShipped 3.
                If typLine.QtyPicked > 0 Then typLine.PickedFlag = 1
                If typLine.PickedFlag = 1 And (typServerQueue.ActionEnum <> 45) Then
                    typLine.QtyShipped = typLine.QtyPicked
                End If
                If typLine.PickedFlag = -1 Then typLine.PickedFlag = 0
                ' Each line is saved with its own procedure call inside the transaction. The
                ' argument order follows the parameter labels shown.
                strSQL.Append(" EXEC dbo.PDA_SaveSalesOrdBulkPickBatchLine " & llBulkPickSlipID)
                strSQL.Append(", " & typLine.QtyShipped) 'Qty_Shipped
                strSQL.Append(", " & typLine.QtyPicked) 'Qty_Picked
                strSQL.Append(", " & typLine.PickedFlag) 'PickedFlag
                strSQL.Append(", " & typLine.BinLocationID) 'Bin_ID
                strSQL.Append(", " & typLine.ProductID) 'Product_ID
                strSQL.Append(", " & typLine.ProductUOMID) 'UOM_ID
                ' The batch text goes through Str2SQL and dates through Date2SQL, while null dates
                ' are written as a literal NULL.
                strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(typLine.SerialBatch.ToString)) 'Serial_Batch
                strSQL.Append(", " & typLine.GradeID & ", ") ' Grade_ID
                If IsDBNull(typLine.UseByDate) Then
                    strSQL.Append(" NULL ")
                Else
                    strSQL.Append(typConnection.dbcConnector.Date2SQL(typLine.UseByDate))
                End If
                If IsDBNull(typLine.MfgDate) Then
                    strSQL.Append(", NULL ")
                Else
                    strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(typLine.MfgDate))
                End If
                strSQL.Append(", " & typLine.PackageID)
                strSQL.AppendLine()

                If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
                ' The first line that fails to save stops the loop, and the failure later triggers
                ' the rollback.
                If blnUpdated = False Then Exit For
            Next
            ' For action 45, the eligible orders and the slip itself move to status enum 4 with no
            ' assignee, and then the reservations are added back.
            If blnUpdated = True And typServerQueue.ActionEnum = 45 Then
                strSQL.Append(" UPDATE SalesOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 4, ReturnTypes.NumField1, False))
                strSQL.Append(", AssignedToID = 0 ")
                strSQL.Append(", LastUpdated = getdate() ")
                strSQL.Append(" WHERE BulkPickSlipID = " & llBulkPickSlipID)
                strSQL.AppendLine(" And SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))
                ' This first write needs no guard because the enclosing condition already requires
                ' blnUpdated.
                blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

                strSQL.Append(" UPDATE SalesOrderBulkSlip SET StatusID = " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 4, ReturnTypes.NumField1, False))
                strSQL.Append(", AssignedToID = 0 ")
                strSQL.Append(", LastUpdated = GetDate() ")
                strSQL.AppendLine(" WHERE ID = " & llBulkPickSlipID)
                If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

                ' For each bin, this adds the sum of SOHQtyShipped from the slip's eligible batch
                ' details to ReservedQty. Example: details of 4 and 6 on the same bin add 10; bins
                ' with no such detail are untouched because of the inner join.
                strSQL.Append(" UPDATE WMS_ProdWHBatchBin SET WMS_ProdWHBatchBin.ReservedQty = WMS_ProdWHBatchBin.ReservedQty + Lines.SOHQuantity")
                strSQL.Append(" FROM")
                strSQL.AppendLine(vbTab & "WMS_ProdWHBatchBin")
                strSQL.AppendLine(" INNER JOIN (")
                strSQL.AppendLine(vbTab & "SELECT ")
                strSQL.AppendLine(vbTab & vbTab & "SUM(SalesOrderBatchDetail.SOHQtyShipped) As SOHQuantity")
                strSQL.AppendLine(vbTab & vbTab & ", SalesOrderBatchDetail.ProdWHBatchBinID ")
                strSQL.AppendLine(vbTab & "FROM ")
                strSQL.AppendLine(vbTab & vbTab & "SalesOrderBatchDetail")
                strSQL.AppendLine(vbTab & "INNER JOIN SalesOrderLine On SalesOrderLine.ID = SalesOrderBatchDetail.SalesOrderLineID")
                strSQL.AppendLine("   INNER JOIN SalesOrder On SalesOrder.ID = SalesOrderLine.SalesOrderID ")
                strSQL.AppendLine(vbTab & "WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID)
                strSQL.AppendLine(vbTab & " And SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))
                strSQL.AppendLine(vbTab & "GROUP BY SalesOrderBatchDetail.ProdWHBatchBinID ")
                strSQL.AppendLine(") As Lines On Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")
                If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

            Else
                ' Outside action 45, every eligible order on the slip takes the slip's dispatch
                ' bin. Then the notes are appended if there are any, and PDA_PickBulkSalesOrder
                ' runs with the queue user.
                strSQL.Append(" UPDATE SalesOrder SET DispatchBinID = " & typBulkPickSLip.DispatchBinID)
                strSQL.Append(", LastUpdated = getdate() ")
                strSQL.AppendLine(" FROM SalesOrder ")
                strSQL.AppendLine(" WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID)
                strSQL.AppendLine(" AND SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", 8, ReturnTypes.NumField1, False))
                If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
                ' Non-empty staged notes are appended to a single order, chosen by TOP 1 among the
                ' slip's orders. The existing notes are cast to NVarchar(4000) first.
                If typBulkPickSLip.Notes <> "" Then
                    strSQL.AppendLine(" UPDATE SalesOrder SET Notes = CAST(Notes AS NVarchar(4000)) + " & typConnection.dbcConnector.Str2SQL(typBulkPickSLip.Notes))
                    strSQL.AppendLine(" FROM SalesOrder WHERE ID = (SELECT TOP 1 ID FROM SalesOrder WHERE BulkPickSlipID = " & llBulkPickSlipID & ")")
                    If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                    strSQL.Clear()
                End If
                strSQL.AppendLine(" EXEC dbo.PDA_PickBulkSalesOrder " & llBulkPickSlipID & ", " & typServerQueue.UserID)
                If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

            End If

            ' Commitments are recalculated on both paths, through ExecSQL rather than
            ' ExecTransaction.
            strSQL.AppendLine(" EXEC dbo.PDA_UpdateBulkSalesOrdCommitments " & llBulkPickSlipID)
            If blnUpdated Then blnUpdated = typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            strSQL.Clear()

            ' Staging rows are deleted before the commit, and their results are not checked.
            If blnUpdated Then
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerSalesOrderBulkPick WHERE BulkPickSlipID = " & llBulkPickSlipID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerSalesOrderBulkPickBatches WHERE BulkPickSlipID = " & llBulkPickSlipID)
            End If

            If blnUpdated Then
                blnUpdated = typConnection.dbcConnector.CommitTransaction
            End If

            ' On any failure the transaction is rolled back. The connector's error is reported
            ' only when one was recorded.
            If blnUpdated = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, CType(-1, MsgBoxStyle))
                End If
            End If

            ' After a successful short-picked slip, each order that has a line with shipped not
            ' equal to ordered is queued for repricing as a SalesOrder reference. The join returns
            ' one row per such line, so an order with two differing lines is added twice.
            If blnUpdated = True And typBulkPickSLip.ShortPickFlag = 1 Then
                strSQL.Clear()
                strSQL.Append("SELECT SalesOrder.ID ")
                strSQL.AppendLine("FROM SalesOrder ")
                strSQL.AppendLine("INNER JOIN SalesOrderLine ON SalesOrder.ID = SalesOrderLine.SalesOrderID ")
                strSQL.AppendLine("WHERE SalesOrder.BulkPickSlipID = " & llBulkPickSlipID)
                strSQL.AppendLine("AND SalesOrderLine.QtyShipped <> SalesOrderLine.QtyOrdered ")
                Dim dsQueue As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
                ' A query error here is logged but does not change the returned result, since the
                ' commit has already happened.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsQueue)
                    Case LANTAVIA.Enums.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case LANTAVIA.Enums.TrueFalseErrorType.False
                        For Each drQueue As DataRow In dsQueue.Tables(0).Rows
                            Dim typShortPickLine As New cls_ServerQueue()
                            typShortPickLine.ReferenceTypeEnum = eServerQueueReferenceType.SalesOrder
                            typShortPickLine.ReferenceID = drQueue("ID")

                            lstRePriceList.Add(typShortPickLine)
                        Next
                End Select
            End If


            Return blnUpdated
        Catch exError As Exception
            ' The exception path rolls back before logging and returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
