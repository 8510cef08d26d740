' Turns a staged customer order pick into saved order data, driven by a server queue entry whose
' ReferenceID is the customer order ID. It reads the staged pick header, batch lines, charges and
' shipments, then builds one long SQL script in a single StringBuilder. That script rolls back the
' order's earlier pick results and writes the new batch lines, extra charges, shipment lines and
' header changes. Nothing is written until that script runs inside a transaction, together with
' the commitment update, the product batch rebuild and the picked event. Only after commit are the
' staging rows removed and the optional despatch queue entry and print requests added.
Imports System.Text
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities

Partial Public Class clsServerQueue

#Region "Stock Despatch - Customer Orders"

    ''' <summary>
    ''' Handles two queue actions: PickDespatch completes the pick, and PickDespatchTerminate saves
    ''' a partial pick and marks the order PartPicked. It returns True only when the transaction
    ''' commits and any queued despatch insert succeeds. bRePriceOrder is ByRef; it is set True when
    ''' extra charges exist or the SHOW_ITEM_SERIAL preference is Yes, and it is also handed to the
    ''' shipment SQL builder. Failures are logged through Err_Handler and return False, except an
    ''' empty batch set, which returns False without logging.
    ''' </summary>
    Private Shared Function ProcessCustomerOrderPick(ByVal typServerQueue As cls_ServerQueue, ByVal typConnection As IConnectionVars, ByRef bRePriceOrder As Boolean) As Boolean
        Try
            Dim strSQL As New StringBuilder
            Dim dtsPick As DataSet
            Dim drwPick As DataRow
            Dim dtsPickLines As DataSet
            Dim dtsPickCharges As DataSet
            Dim dtsPickShipments As DataSet
            Dim lngOrderID As Long
            Dim bInsertOrderLine As Boolean
            Dim ldblAppVal As Decimal
            ' Filled by GetCustomerOrderPickTraceOutBatches before any SQL runs, and inserted
            ' after the old WMS_ProductBatch rows for this order are deleted.
            Dim lstPrdBatch As New List(Of cls_WMS_ProductBatch)
            Dim typWMS_ProdWHBatchBin As New cls_WMS_ProdWHBatchBin
            ' Every query and statement below filters on this ID, so it must be the
            ' CustomerOrder.ID the staging tables were written for.
            lngOrderID = typServerQueue.ReferenceID


            'Pick Header
            strSQL.AppendLine("SELECT ServerCustomerOrderPick.*")
            strSQL.AppendLine(", CustomerOrder.PrincipalID, CustomerOrder.WarehouseID, CustomerOrder.OperationalStatusID, CustomerOrder.CustomerID, CustomerOrder.DestinationID")
            strSQL.AppendLine(" FROM ServerCustomerOrderPick ")
            strSQL.AppendLine("INNER JOIN CustomerOrder ON CustomerOrder.ID = ServerCustomerOrderPick.CustomerOrderID ")
            strSQL.AppendLine("WHERE ServerCustomerOrderPick.CustomerOrderID = " & lngOrderID)
            ' The header row is joined to CustomerOrder so the principal, warehouse, status,
            ' customer and destination are on hand for the batch query and the later updates.
            dtsPick = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPick) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False 'Unable to process
            End If
            ' A missing header stops processing only for PickDespatch; for a terminate action the
            ' code still goes on to read row 0 of the header table.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPick) = TrueFalseErrorType.True And typServerQueue.ActionEnum = eServerQueueAction.PickDespatch Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception("Unable to find header pick information for Order ID " & lngOrderID), MsgBoxStyle.Critical)
                Return False 'Unable to process
            End If
            drwPick = dtsPick.Tables(0).Rows(0)

            'Check the status of a pick
            If typServerQueue.ActionEnum = eServerQueueAction.PickDespatch Then
                ' The stored OperationalStatusID is mapped back to the physical status enum
                ' through the parameter table. A full pick is refused when the order is already
                ' fully picked, despatched or cancelled; a terminate action skips this check.
                Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", CLng(drwPick("OperationalStatusID")), ReturnTypes.NumField1)
                    Case eCustOrdPhysicalStatus.FullyPresent _
                        , eCustOrdPhysicalStatus.PickedAutoComplete _
                        , eCustOrdPhysicalStatus.DespatchSingle _
                        , eCustOrdPhysicalStatus.WithDD
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception("Unable pick Customer Order ID " & lngOrderID & " as it has already been picked"), MsgBoxStyle.Critical)
                        Return False 'Unable to process
                    Case eCustOrdPhysicalStatus.Cancelled
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, New Exception("Unable pick Customer Order ID " & lngOrderID & " as it has been cancelled"), MsgBoxStyle.Critical)
                        Return False 'Unable to process
                End Select
            End If
            strSQL.Clear()

            strSQL.AppendLine("SELECT ServerCustomerOrderPickBatches.*, ")
            ' SOHQty falls back to 0 when no bin record matches, and the create-serial rule
            ' further down relies on that 0.
            strSQL.AppendLine("CustomerOrderLine.ProductID as OrderLineProductID, ISNULL(WMS_ProdWHBatchBin.SOHQty, 0) As SOHQty ")
            strSQL.AppendLine("FROM ServerCustomerOrderPickBatches")
            strSQL.AppendLine("INNER JOIN CustomerOrderLine On CustomerOrderLine.ID = ServerCustomerOrderPickBatches.CustomerOrderLineID ")
            strSQL.AppendLine("LEFT JOIN WMS_ProdWHBatchBin On (WMS_ProdWHBatchBin.PrincipalID = " & drwPick("PrincipalID"))
            ' The stock record is found by the batch row's own ProductID when it is set and
            ' non-zero; otherwise the order line's product is used.
            strSQL.AppendLine("And WMS_ProdWHBatchBin.ProductID =  (CASE WHEN ISNULL(ServerCustomerOrderPickBatches.ProductID,0)=0 THEN CustomerOrderLine.ProductID ELSE ServerCustomerOrderPickBatches.ProductID END)")
            strSQL.AppendLine("And WMS_ProdWHBatchBin.WarehouseID = " & drwPick("WarehouseID"))
            strSQL.AppendLine("And WMS_ProdWHBatchBin.Serial_Batch = ServerCustomerOrderPickBatches.SerialBatch")
            ' Both dates are compared through the same placeholder for NULL, so a batch with no
            ' use-by or manufacture date still matches a bin record that also has none.
            strSQL.AppendLine("And ISNULL(WMS_ProdWHBatchBin.UseByDate ,'1900-01-01') =  ISNULL(ServerCustomerOrderPickBatches.UseByDate, '1900-01-01')")
            strSQL.AppendLine("AND ISNULL(WMS_ProdWHBatchBin.MfgDate ,'1900-01-01') =  ISNULL(ServerCustomerOrderPickBatches.MfgDate, '1900-01-01') ")
            strSQL.AppendLine("AND WMS_ProdWHBatchBin.BinLocationID = ServerCustomerOrderPickBatches.BinLocationID")
            strSQL.AppendLine("AND WMS_ProdWHBatchBin.GradeID = ServerCustomerOrderPickBatches.GradeID")
            strSQL.AppendLine("AND WMS_ProdWHBatchBin.StockNotesID = ServerCustomerOrderPickBatches.NotesID) ")
            strSQL.AppendLine(" WHERE ServerCustomerOrderPickBatches.CustomerOrderID = " & lngOrderID)
            ' Rows are processed, and their SQL emitted, in CreateSerial then ID order, so the
            ' statement order in the script follows this sort.
            strSQL.AppendLine(" ORDER BY ServerCustomerOrderPickBatches.CreateSerial, ServerCustomerOrderPickBatches.ID ")
            dtsPickLines = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPickLines)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False 'Unable to process
                Case TrueFalseErrorType.True
                    ' No staged batch lines means there is nothing to pick, so the order is left
                    ' untouched.
                    Return False
                Case Else
                    'Do Nothing
            End Select
            ' The view covers every staged batch line and is passed to CreateNewSerial for each
            ' row that needs a new serial.
            Dim dtvBatch As New DataView(dtsPickLines.Tables(0))
            ' Trace-out batches are gathered before any database change, so a failure here leaves
            ' the order as it was.
            If GetCustomerOrderPickTraceOutBatches(typServerQueue, lstPrdBatch, typConnection) = False Then
                Return False
            End If

            'Pick Charges
            dtsPickCharges = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerCustomerOrderPickCharges WHERE CustomerOrderID = " & lngOrderID)
            ' Charges and shipments may be empty; only a query error stops processing.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPickCharges) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False  'Unable to process
            End If

            dtsPickShipments = typConnection.dbcConnector.GetDataSet("SELECT * FROM ServerCustomerOrderPickShipment WHERE CustomerOrderID = " & lngOrderID)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsPickShipments) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False  'Unable to process
            End If

            'Rollback Order
            strSQL.Clear()
            ' These rollback statements open the script, so earlier picked or shipped batch detail
            ' and packages are cleared before the new lines are saved in the same transaction.
            ' Shipped quantities on order lines are reset only for a full pick.
            strSQL.AppendLine("EXEC dbo.RollbackCustOrder " & lngOrderID)
            strSQL.AppendLine(" DELETE FROM CustomerOrderBatchDetail WHERE CustomerOrderID = " & lngOrderID & " AND (QtyShipped <> 0 OR QtyPicked <> 0)")
            strSQL.AppendLine("DELETE FROM CustomerOrderPackage WHERE CustomerOrderID = " & lngOrderID)
            If typServerQueue.ActionEnum = eServerQueueAction.PickDespatch Then
                strSQL.AppendLine("UPDATE CustomerOrderLine SET QtyShipped = 0 WHERE CustomerOrderID = " & lngOrderID)
            End If

            'Pick Batch Lines
            Dim bInsertCustomerOrderMultiPackLine As Boolean
            ' Declared but never used below.
            Dim ldblCustOrdLineID As Long
            For Each drwItem As DataRow In dtsPickLines.Tables(0).Rows
                With drwItem
                    'if the qty picked is not 0 then we just save the qty picked
                    '(no matter dispatch or despatch. if it is dispatch, we basically finish it here. if it is despatch, we finish it when despatch is tried out)
                    If typServerQueue.ActionEnum = eServerQueueAction.PickDespatchTerminate Then
                        ' A terminate action saves every staged line, even with zero picked, so
                        ' the partial state is kept. A full pick saves only lines with a non-zero
                        ' picked quantity; for example a line with QtyPicked 0 is skipped and
                        ' stays cleared by the rollback.
                        bInsertCustomerOrderMultiPackLine = True
                    Else
                        If drwItem("QtyPicked") <> 0 Then
                            bInsertCustomerOrderMultiPackLine = True
                        Else
                            bInsertCustomerOrderMultiPackLine = False
                        End If
                    End If
                    If bInsertCustomerOrderMultiPackLine = True Then
                        ' Any positive rounded picked quantity forces PickedFlag to "1", whatever
                        ' the staged flag said.
                        If Decimal.Compare(gcmlFunction.GetValue(drwItem("QtyPicked").ToString, enumRoundOff.QuantityField), 0) > 0 Then
                            drwItem("PickedFlag") = "1"
                        End If
                        ' Only on a full pick do flagged lines ship what was picked; for example
                        ' QtyPicked 4 gives QtyShipped 4. A terminate keeps the staged QtyShipped.
                        If Decimal.Compare(gcmlFunction.GetValue(drwItem("PickedFlag").ToString, enumRoundOff.QuantityField), 1) = 0 And typServerQueue.ActionEnum = eServerQueueAction.PickDespatch Then
                            drwItem("QtyShipped") = drwItem("QtyPicked")
                        End If
                        ' A staged flag of -1 is stored as 0, so the save procedure gets only 0 or
                        ' 1 from these rules.
                        If Decimal.Compare(gcmlFunction.GetValue(drwItem("PickedFlag").ToString, enumRoundOff.QuantityField), -1) = 0 Then
                            drwItem("PickedFlag") = 0
                        End If

                        ' Rows staged with CreateSerial 1 get a serial created before their batch
                        ' line is saved; any failure aborts before the transaction starts.
                        If Val(drwItem("CreateSerial").ToString) = 1 Then
                            If CreateNewSerial(drwItem, drwPick, typServerQueue.UserID, typConnection, dtvBatch) = False Then
                                Return False
                            End If
                        End If
                        ' This catches a picked quantity taken from a bin with no stock on hand,
                        ' or no matching stock record, on a row not already set to create a
                        ' serial. A serial is created there only when the stock bin is the pick
                        ' bin and the ALLOW_CREATE_SERIAL preference is Yes.
                        If (drwItem("SOHQty") <= 0 AndAlso drwItem("CreateSerial") = 0 And drwItem("QtyPicked") > 0) AndAlso Val(drwItem("BinLocationID").ToString) > 0 Then
                            'Mod Start 165204
                            If drwItem("StockBinLocationID") = drwItem("BinLocationID") AndAlso clsClientPreferences.GetClientPrefDefaultID("ALLOW_CREATE_SERIAL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                                If CreateNewSerial(drwItem, drwPick, typServerQueue.UserID, typConnection, dtvBatch) = False Then
                                    Return False
                                End If
                            End If
                            'Mod End 165204
                        End If

                        ' When stock was taken from a different bin than the one picked to, a move
                        ' statement is added ahead of this line's save. The move passes the batch,
                        ' grade, dates, target bin and user, plus the product only when ProductID
                        ' is positive.
                        If Val(drwItem("StockBinLocationID").ToString) > 0 AndAlso drwItem("StockBinLocationID") <> drwItem("BinLocationID") AndAlso Val(drwItem("QtyPicked").ToString) > 0 Then
                            strSQL.Append("EXEC dbo.PickCustOrderkMoveStock " & drwItem("CustomerOrderLineID") & ", " & drwItem("StockBinLocationID") & ", " & drwItem("QtyPicked"))
                            'Mod Start 165204
                            strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(drwItem("SerialBatch").ToString) & ", " & drwItem("GradeID"))
                            If IsDBNull(drwItem("UseByDate")) Then
                                strSQL.Append(", NULL ")
                            Else
                                strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(drwItem("UseByDate"))))
                            End If
                            If IsDBNull(drwItem("MfgDate")) Then
                                strSQL.Append(", NULL ")
                            Else
                                strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(drwItem("MfgDate"))))
                            End If
                            strSQL.AppendLine("," & drwItem("BinLocationID") & ", " & typServerQueue.UserID)
                            If drwItem("ProductID") > 0 Then
                                strSQL.AppendLine("," & drwItem("ProductID"))
                            End If
                            'Mod End 165204
                        End If

                        ' One SaveCustOrdBatchLine call per saved row, with positional arguments.
                        ' The NotesID/StockNotes and LabelPrintCount arguments are added only when
                        ' those columns exist in the staged result, so the argument count follows
                        ' the staging table's shape.
                        strSQL.Append(" EXEC dbo.SaveCustOrdBatchLine " & lngOrderID & ", " & drwItem("CustomerOrderLineID"))
                        strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(drwItem("SerialBatch").ToString) & ", " & drwItem("QtyOrdered"))
                        strSQL.Append(", " & drwItem("QtyShipped"))
                        strSQL.Append(", " & drwItem("QtyPicked"))
                        strSQL.Append(", " & drwItem("PickedFlag"))
                        strSQL.Append(", " & drwItem("BinLocationID") & ", " & drwItem("GradeID") & ", ")
                        If IsDBNull(drwItem("UseByDate")) Then
                            strSQL.Append(" NULL ")
                        Else
                            strSQL.Append(typConnection.dbcConnector.Date2SQL(CDate(drwItem("UseByDate"))))
                        End If
                        If IsDBNull(drwItem("MfgDate")) Then
                            strSQL.Append(", NULL ")
                        Else
                            strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(drwItem("MfgDate"))))
                        End If
                        strSQL.Append(", " & drwItem("PackageID"))
                        strSQL.Append(", " & drwItem("ScannedFlag"))
                        strSQL.Append(", " & drwItem("PickUOMPickedQty"))
                        strSQL.Append(", " & drwItem("PickUOMShippedQty"))
                        strSQL.Append(", " & drwItem("PickProdAltUOMID"))
                        strSQL.Append(", " & drwItem("ProductID"))
                        If drwItem.Table.Columns.Contains("NotesID") Then
                            strSQL.Append(", " & drwItem("NotesID"))
                            ' Stock notes text is sent only for a positive NotesID and only when
                            ' the column exists; otherwise NULL keeps the argument position.
                            If drwItem("NotesID") > 0 Then
                                If drwItem.Table.Columns.Contains("StockNotes") Then
                                    'Mod start 160443
                                    strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(drwItem("StockNotes")))
                                    'Mod end 160443
                                Else
                                    strSQL.Append(", NULL ")
                                End If
                            Else
                                strSQL.Append(", NULL ")
                            End If
                        End If
                        If drwItem.Table.Columns.Contains("LabelPrintCount") Then
                            strSQL.Append(", " & drwItem("LabelPrintCount"))
                        End If
                        strSQL.AppendLine()
                    End If
                End With
            Next

            'Mod start 80438

            If typConnection.dbcConnector.DatasetIsEmpty(dtsPickCharges) = TrueFalseErrorType.False Then
                ' Extra charges change the order value, so the caller is told to reprice. Each
                ' staged charge becomes a plain insert into the order's extra charges.
                bRePriceOrder = True
                For Each drwItem As DataRow In dtsPickCharges.Tables(0).Rows
                    strSQL.AppendLine("INSERT INTO CustomerOrderExtraCharges(CustomerOrderID, ChargeID, ChargeQuantity, ChargeUOMID)")
                    strSQL.Append("VALUES(" & lngOrderID & ", " & drwItem("ChargeID") & ", " & drwItem("ChargeQuantity"))
                    strSQL.AppendLine(", " & drwItem("ChargeUOMID") & ")")
                Next
            End If

            'Mod end 80438

            'Pick Shipment Lines
            strSQL.AppendLine(GetSQL_SaveCustomerOrderShipmentLines(typConnection, dtsPickShipments, bRePriceOrder, drwPick("CustomerID"), drwPick("DestinationID"), lngOrderID))

            ' Terminate: the order is set to PartPicked and unassigned. The SOH quantity shipped
            ' on the order's batch detail is then summed per batch bin record and added back to
            ' ReservedQty. For example, two detail rows on one bin record with 3 and 2 add 5, and
            ' bin location -99 is left out.
            If typServerQueue.ActionEnum = eServerQueueAction.PickDespatchTerminate Then
                strSQL.AppendLine(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PartPicked, ReturnTypes.NumField1))
                strSQL.AppendLine(", AssignedToID = 0 ")
                strSQL.AppendLine(", LastUpdated = getdate() ")
                strSQL.AppendLine(" WHERE ID = " & lngOrderID)

                strSQL.AppendLine(" UPDATE WMS_ProdWHBatchBin SET WMS_ProdWHBatchBin.ReservedQty = WMS_ProdWHBatchBin.ReservedQty + Lines.SOHQuantity")
                strSQL.AppendLine(" FROM")
                strSQL.AppendLine(vbTab & "WMS_ProdWHBatchBin")
                strSQL.AppendLine(" INNER JOIN (")
                strSQL.AppendLine(vbTab & "SELECT ")
                strSQL.AppendLine(vbTab & vbTab & "SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity")
                strSQL.AppendLine(vbTab & vbTab & ", CustomerOrderBatchDetail.ProdWHBatchBinID ")
                strSQL.AppendLine(vbTab & "FROM ")
                strSQL.AppendLine(vbTab & vbTab & "CustomerOrderBatchDetail")
                strSQL.AppendLine(vbTab & "INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID")
                strSQL.AppendLine(vbTab & "WHERE CustomerOrderBatchDetail.CustomerOrderID = " & lngOrderID)
                strSQL.AppendLine(vbTab & "GROUP BY CustomerOrderBatchDetail.ProdWHBatchBinID ")
                strSQL.AppendLine(") AS Lines ON Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")
                strSQL.AppendLine(" WHERE WMS_ProdWHBatchBin.BinLocationID <> -99 ")
            Else
                ' Full pick: the despatch bin from the staging header is copied to the order.
                ' Notes are written only when the staged notes are non-empty, so blank staging
                ' notes never overwrite existing ones, and then the pick procedure runs.
                strSQL.AppendLine(" UPDATE CustomerOrder SET DispatchBinID = " & drwPick("DispatchBinID"))
                strSQL.AppendLine(", LastUpdated = GetDate() ")
                strSQL.AppendLine(", AssignedToID = 0 ")
                If drwPick("Notes").ToString <> "" Then
                    strSQL.AppendLine(", Notes = " & typConnection.dbcConnector.Str2SQL(drwPick("Notes")))
                End If
                strSQL.AppendLine(" WHERE ID = " & lngOrderID)
                strSQL.AppendLine(" EXEC dbo.PickCustOrder " & lngOrderID & ", " & typServerQueue.UserID & ", 0 ")
            End If

            'Start the transaction and the run the SQL
            Dim bSave As Boolean
            ' Every statement built so far runs here as one batch inside the transaction, so the
            ' rollback, saves, charges, shipments and header updates succeed or fail together.
            bSave = typConnection.dbcConnector.BeginTransaction
            If bSave = True Then
                bSave = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
            End If

            If bSave = True Then
                'Final Calculation Stuff
                strSQL.Clear()
                ' A second batch in the same transaction updates commitments after the pick data
                ' is in place. Only for a full pick does it then set the status to
                ' PickedAutoComplete.
                strSQL.AppendLine(" EXEC dbo.UpdateCustOrdCommitments " & lngOrderID)

                If typServerQueue.ActionEnum = eServerQueueAction.PickDespatch Then
                    strSQL.AppendLine(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.PickedAutoComplete, ReturnTypes.NumField1))
                    strSQL.AppendLine(", AssignedToID = 0 ")
                    strSQL.AppendLine(", LastUpdated = GETDATE() ")
                    strSQL.AppendLine(" WHERE ID = " & lngOrderID)
                End If
                bSave = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)

                strSQL.Clear()
            End If

            'Removed add of product batch as it can be a serialised product
            If bSave = True Then
                ' The product batch records for this order are replaced rather than merged: old
                ' rows for this document are deleted, then the trace-out list gathered earlier is
                ' inserted.
                bSave = typConnection.dbcConnector.ExecTransaction("DELETE FROM WMS_ProductBatch WHERE DocumentType = " & eWMS_DocumentType.CustomerOrder & " AND DocumentID = " & lngOrderID)
            End If
            If bSave = True Then
                bSave = clsProductBatch.InsertProductBatches(lstPrdBatch, typConnection, True)
            End If

            If bSave = True Then
                ' With item serials shown, the caller is asked to reprice even when no charges
                ' were staged.
                If clsClientPreferences.GetClientPrefDefaultID("SHOW_ITEM_SERIAL", typConnection) = clsYesNoVar.Yes(typConnection) Then
                    bRePriceOrder = True
                End If
            End If
            'Add event
            If bSave = True Then
                ' The picked event is created inside the transaction, so it is committed or rolled
                ' back with the pick.
                clsEvent.CreateCustomerOrderEvent(eEventType.CustomerOrderPicked, lngOrderID, Guid.NewGuid, typConnection, True)
            End If

            If bSave = True Then
                bSave = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any failed step, including the commit, rolls back everything since BeginTransaction
            ' and logs the connector's last error.
            If bSave = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            'Delete Server queue stuff
            If bSave = True Then
                'Finally delete all pick record content
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPick WHERE CustomerOrderID = " & lngOrderID)
                ' Staging rows are deleted only after a successful commit, so a failed run leaves
                ' the staged pick data in place. These deletes run outside the transaction and do
                ' not change bSave.
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickBatches WHERE CustomerOrderID = " & lngOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickTraceOut WHERE CustomerOrderID = " & lngOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickCharges WHERE CustomerOrderID = " & lngOrderID)
                typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderPickShipment WHERE CustomerOrderID = " & lngOrderID)
            End If

            'Add Server queue customer order despatch
            If bSave = True AndAlso clsClientPreferences.GetClientPrefDefaultID("AUTO_DESPATCH_ON_PICKCOMPLETE", typConnection) = clsYesNoVar.Yes(typConnection) AndAlso typServerQueue.ActionEnum = eServerQueueAction.PickDespatch Then
                strSQL.Clear()
                ' With AUTO_DESPATCH_ON_PICKCOMPLETE set to Yes, a full pick queues a
                ' CustomerOrderDespatch action for the same order and user. A failed insert turns
                ' the method's result to False even though the pick is already committed.
                strSQL.AppendLine("INSERT INTO ServerQueue(ReferenceTypeEnum, ReferenceID, UserID, LogWhen, ActionEnum)")
                strSQL.AppendLine("VALUES(" & ReferenceType.CUSTOMERORDER & ", " & lngOrderID & ", " & typServerQueue.UserID & ", GetDate(), " & eServerQueueAction.CustomerOrderDespatch & ")")
                bSave = typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If

            ' Each print preference is checked on its own and can add one print request for this
            ' order, sent to the queue entry's printer area. The print inserts do not change
            ' bSave, so a failed print request does not alter the result.
            If bSave = True AndAlso clsClientPreferences.GetClientPrefDefaultID("PRINT_DESPATCH_DOCKET_ON_PICK", typConnection) = clsYesNoVar.Yes(typConnection) Then
                strSQL.Clear()
                Dim typPrintRequest As New cls_PrintRequest
                typPrintRequest.DocumentType = enumPrintRequestDocumentType.CustomerOrder
                typPrintRequest.DocumentID = typServerQueue.ReferenceID
                typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
                typPrintRequest.UserID = typServerQueue.UserID
                strSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))
                typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If
            If bSave And clsClientPreferences.GetClientPrefDefaultID("PRINT_LABELS_WHEN_PICKED", typConnection) = clsYesNoVar.Yes(typConnection) Then
                strSQL.Clear()
                Dim typPrintRequest As New cls_PrintRequest
                typPrintRequest.DocumentType = enumPrintRequestDocumentType.CustomerOrderLabel
                typPrintRequest.DocumentID = typServerQueue.ReferenceID
                typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
                typPrintRequest.UserID = typServerQueue.UserID
                strSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))
                typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If
            If bSave And clsClientPreferences.GetClientPrefDefaultID("PRINT_EPG_AT_PICKED", typConnection) = clsYesNoVar.Yes(typConnection) Then
                strSQL.Clear()
                Dim typPrintRequest As New cls_PrintRequest
                typPrintRequest.DocumentType = enumPrintRequestDocumentType.EnterpriseEPG
                typPrintRequest.DocumentID = typServerQueue.ReferenceID
                typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
                typPrintRequest.UserID = typServerQueue.UserID
                strSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))
                typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If
            If bSave And clsClientPreferences.GetClientPrefDefaultID("PRINT_DG_DECLARATION_AT_PICK", typConnection) = clsYesNoVar.Yes(typConnection) Then
                strSQL.Clear()
                Dim typPrintRequest As New cls_PrintRequest
                typPrintRequest.DocumentType = enumPrintRequestDocumentType.CustomerOrderDeclarationDG
                typPrintRequest.DocumentID = typServerQueue.ReferenceID
                typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID
                typPrintRequest.UserID = typServerQueue.UserID
                strSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typConnection))
                typConnection.dbcConnector.ExecSQL(strSQL.ToString)
            End If

            ' True here means the pick committed and any auto-despatch queue insert succeeded.
            Return bSave
        Catch ex As Exception
            ' Any exception rolls back the open transaction, is logged with this method's name,
            ' and reports failure.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region


End Class
