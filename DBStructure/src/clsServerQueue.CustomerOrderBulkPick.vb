' Runs a queued bulk pick of customer orders. It loads the bulk slip and its lines and checks the
' slip's status and assignee. Inside one database transaction, it resets earlier pick data for the
' slip's non-cancelled orders and replays each line through stored procedures. The queue action
' then picks the finish: the consolidated action moves orders and slip to awaiting transfer and
' adds bin reservations, while other actions copy dispatch bin, instructions and notes and run the
' bulk pick procedure. After commit it may queue third-party invoice prints through
' PrintThirdPartyInvoices_ForBulkPick, and orders whose shipped and charge quantities differ are
' flagged and added to the shared reprice list.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Class clsServerQueue

#Region "Private Shared Function ProcessCustomerOrderBulkPick(typServerQueue As cls_ServerQueue, typConnection As IConnectionVars, lstRePriceList As List(Of cls_ServerQueue), typRePriceConsignment As IRepriceConsignment) As Boolean"
    ''' <summary>
    ''' Returns False when the slip details cannot be loaded, when any transactional step fails, or
    ''' on an exception. A slip with the wrong status or assignee is logged as critical but returns
    ''' True. Entries are added to lstRePriceList and passed on with typRePriceConsignment to
    ''' ProcessReAllocateReservations.
    ''' </summary>
    Private Shared Function ProcessCustomerOrderBulkPick(typServerQueue As cls_ServerQueue, typConnection As IConnectionVars,
                                                            lstRePriceList As List(Of cls_ServerQueue) _
                                                            , typRePriceConsignment As IRepriceConsignment) As Boolean
        Try

            Dim strSQL As New System.Text.StringBuilder
            Dim blnOK As Boolean

            Dim lngBulkPickID As Long
            Dim dsCustomerOrderBulkSlip As DataSet = Nothing
            Dim dsLines As DataSet = Nothing

            ' The queue item's ReferenceID is the bulk pick slip ID, which keys every statement
            ' below.
            lngBulkPickID = typServerQueue.ReferenceID

            ' After this call the slip row is read from the first table of
            ' dsCustomerOrderBulkSlip, and the lines from the first table of dsLines.
            If GetCustomerOrderBulkSlipDetails(lngBulkPickID, dsCustomerOrderBulkSlip, dsLines, typConnection) = False Then
                Return False
            Else
                Dim drBulkSlip As DataRow
                drBulkSlip = dsCustomerOrderBulkSlip.Tables(0).Rows(0)

                ' The slip's StatusID is mapped through the CUSTOMER_ORDER_PHYSICAL_STATUS
                ' parameter values. Processing continues only for Picking or AwaitingPicking, and
                ' only when the slip is assigned to the queue item's user.
                Select Case clsParamVar.GetEnum(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", drBulkSlip("StatusID"), ReturnTypes.NumField1, False)
                    Case eCustOrdPhysicalStatus.Picking, eCustOrdPhysicalStatus.AwaitingPicking
                        If drBulkSlip("AssignedToID") <> typServerQueue.UserID Then
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable to pick order no " & drBulkSlip("SlipNumber") & " as it has been assigned to another user."), vbCritical)
                            Return True
                        End If
                    Case Else
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, New Exception("Unable to pick order no " & drBulkSlip("SlipNumber") & " as it no longer has a valid status for picking."), vbCritical)
                        Return True
                End Select
                drBulkSlip = Nothing
            End If

            ' From here on, blnOK gates every ExecTransaction call, so after the first failure the
            ' later batches are skipped and the block at the end rolls back the whole transaction.
            blnOK = typConnection.dbcConnector.BeginTransaction


            ' The first batch runs the rollback procedure and then clears earlier pick results, so
            ' the line replay below starts from zero. The table statements skip cancelled orders.
            strSQL.AppendLine("EXEC dbo.[RollbackCustOrderBulkSlip] " & lngBulkPickID)

            ' Batch detail rows with QtyOrdered 0 and a nonzero QtyShipped exist only through
            ' picking, so they are deleted outright rather than zeroed.
            [strSQL].AppendLine(" DELETE CustomerOrderBatchDetail FROM CustomerOrderBatchDetail ")
            [strSQL].AppendLine(" INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID ")
            [strSQL].AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " + lngBulkPickID.ToString + " And QtyShipped <> 0 ")
            strSQL.AppendLine(" And CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))
            [strSQL].AppendLine(" And CustomerOrderBatchDetail.QtyOrdered = 0 ")

            ' The remaining batch detail rows that carry shipped or picked quantities are zeroed,
            ' and their batch bin link is cleared.
            strSQL.AppendLine("UPDATE CustomerOrderBatchDetail SET QtyShipped = 0, SOHQtyShipped = 0, ProdWHBatchBinID = 0")
            [strSQL].AppendLine(", QtyPicked = 0 ")
            strSQL.AppendLine(" FROM CustomerOrderBatchDetail ")
            strSQL.AppendLine(" INNER JOIN CustomerOrder On CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID ")
            strSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " + lngBulkPickID.ToString + " And (QtyShipped <> 0 Or QtyPicked <> 0) ")
            strSQL.AppendLine(" And CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))


            [strSQL].AppendLine(" DELETE CustomerOrderPackage FROM CustomerOrderPackage ")
            [strSQL].AppendLine(" INNER JOIN CustomerOrder On CustomerOrder.ID = CustomerOrderPackage.CustomerOrderID ")
            [strSQL].AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " + lngBulkPickID.ToString)
            strSQL.AppendLine(" And CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))


            ' Order lines lose their shipped quantity. For example, with QtyOrdered 5,
            ' BackOrderQty becomes 0 when the order's AllowPartialBackorders is 0, and 5
            ' otherwise.
            [strSQL].AppendLine(" UPDATE CustomerOrderLine Set QtyShipped = 0, BackOrderQty = Case When CustomerOrder.AllowPartialBackorders = 0 Then")
            [strSQL].AppendLine(vbTab & "  0  ")
            [strSQL].AppendLine(" ELSE ")
            [strSQL].AppendLine("   QtyOrdered ")
            [strSQL].AppendLine(" END ")
            [strSQL].AppendLine(" FROM CustomerOrderLine ")
            [strSQL].AppendLine(" INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID ")
            [strSQL].AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " + lngBulkPickID.ToString)
            strSQL.AppendLine(" And CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))

            ' ShortPickFlag is copied from the slip row loaded at the start, and the queue user is
            ' stamped as the last user.
            strSQL.AppendLine(" UPDATE CustomerOrderBulkSlip SET ShortPickFlag = " & dsCustomerOrderBulkSlip.Tables(0).Rows(0).Item("ShortPickFlag"))
            strSQL.AppendLine(", LastUserID = " & typServerQueue.UserID)
            strSQL.AppendLine(", LastUpdated = GetDate() ")
            strSQL.AppendLine(" WHERE ID = " & lngBulkPickID)

            If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)

            strSQL.Clear()

            Dim drOrderLines As DataRow
            ' Each line is sent as its own ExecTransaction batch, and the loop stops at the first
            ' failed batch.
            For Each drOrderLines In dsLines.Tables(0).Rows
                With drOrderLines
                    ' Any positive QtyPicked marks the line as picked, even if PickedFlag was 0.
                    If .Item("QtyPicked") > 0 Then
                        .Item("PickedFlag") = 1
                    End If
                    ' Only non-consolidated actions overwrite QtyShipped with QtyPicked. For
                    ' example, a line picked 4 ships 4. The consolidated action keeps the loaded
                    ' QtyShipped.
                    If .Item("PickedFlag") = 1 And typServerQueue.ActionEnum <> eServerQueueAction.CustomerOrderBulkPick_Consolidated Then
                        .Item("QtyShipped") = .Item("QtyPicked")
                    End If

                    ' A PickedFlag that GetValue evaluates to -1 is passed to the procedures as 0.
                    If gcmlFunction.GetValue(.Item("PickedFlag").ToString, 6) = -1 Then
                        .Item("PickedFlag") = 0
                    End If

                    ' Cross-dock lines go only through the cross-dock procedure, keyed by
                    ' CNItemLineID. They skip the bin move and the batch line save.
                    If .Item("CrossDockFlag") = YesNoType.Yes Then
                        strSQL.AppendLine("EXEC dbo.SaveCustOrdCrossDockPick " & lngBulkPickID & ", " & .Item("CNItemLineID") & ", " & .Item("PickedFlag"))
                    Else
                        ' When a stock bin is recorded and differs from the picked bin, the move
                        ' SQL is placed ahead of the batch line save in the same batch, so the
                        ' stock is moved before the line is saved.
                        If Val(.Item("StockBinLocationID").ToString) > 0 Then
                            If .Item("StockBinLocationID") <> .Item("BinLocationID") Then
                                strSQL.Append(GetSQL_MoveCustomerOrderBulkSlipStock(typConnection, drOrderLines, typServerQueue))
                            End If
                        End If

                        ' The arguments are positional and must stay in this order: slip, shipped,
                        ' picked, flag, bin, product, UOM, serial batch (quoted by Str2SQL),
                        ' grade, use-by date, manufacture date, package, destination.
                        strSQL.Append(" EXEC dbo.SaveCustOrdBulkPickBatchLine " & lngBulkPickID)
                        strSQL.Append(", " & .Item("QtyShipped"))
                        strSQL.Append(", " & .Item("QtyPicked"))
                        strSQL.Append(", " & .Item("PickedFlag"))
                        strSQL.Append(", " & .Item("BinLocationID"))
                        strSQL.Append(", " & .Item("ProductID"))
                        strSQL.Append(", " & .Item("ProductUOMID"))
                        strSQL.Append(", " & typConnection.dbcConnector.Str2SQL(.Item("SerialBatch").ToString))
                        strSQL.Append(", " & .Item("GradeID") & ", ")
                        ' Missing dates are sent as SQL NULL, and other dates are formatted by
                        ' Date2SQL. The comma before the use-by date is written with GradeID.
                        If IsDBNull(.Item("UseByDate")) Then
                            strSQL.Append(" NULL ")
                        Else
                            strSQL.Append(typConnection.dbcConnector.Date2SQL(CDate(.Item("UseByDate"))))
                        End If
                        If IsDBNull(.Item("MfgDate")) Then
                            strSQL.Append(", NULL ")
                        Else
                            strSQL.Append(", " & typConnection.dbcConnector.Date2SQL(CDate(.Item("MfgDate"))))
                        End If
                        strSQL.Append(", " & .Item("PackageID"))
                        strSQL.Append(", " & .Item("DestinationID"))
                        strSQL.AppendLine()
                    End If
                End With
                If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
                If Not blnOK Then
                    Exit For
                End If
            Next

            ' Consolidated path: orders and slip go to AwaitingTransfer, are unassigned, and
            ' reserve their shipped stock instead of being picked.
            If blnOK And typServerQueue.ActionEnum = eServerQueueAction.CustomerOrderBulkPick_Consolidated Then
                strSQL.Append(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.AwaitingTransfer, ReturnTypes.NumField1, False))
                strSQL.Append(", AssignedToID = 0 ")
                strSQL.Append(", LastUpdated = getdate() ")
                strSQL.Append(" WHERE BulkPickSlipID = " + lngBulkPickID.ToString)
                strSQL.AppendLine(" And CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))

                ' This assignment runs only when blnOK was already True, so it cannot hide an
                ' earlier failure.
                blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

                strSQL.Append(" UPDATE CustomerOrderBulkSlip SET StatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.AwaitingTransfer, ReturnTypes.NumField1, False))
                strSQL.Append(", AssignedToID = 0 ")
                strSQL.Append(", LastUpdated = GetDate() ")
                strSQL.AppendLine(" WHERE ID = " + lngBulkPickID.ToString)
                If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()
                ' Each batch bin's ReservedQty grows by the sum of SOHQtyShipped over all batch
                ' details of the slip's orders. The grouping updates each bin once. For example,
                ' details of 3 and 2 on bin 10 add 5 to bin 10.
                strSQL.Append(" UPDATE WMS_ProdWHBatchBin SET WMS_ProdWHBatchBin.ReservedQty = WMS_ProdWHBatchBin.ReservedQty + Lines.SOHQuantity")
                strSQL.Append(" FROM")
                strSQL.AppendLine(vbTab & "WMS_ProdWHBatchBin")
                strSQL.AppendLine(" INNER JOIN (")
                strSQL.AppendLine(vbTab & "SELECT ")
                strSQL.AppendLine(vbTab & vbTab & "SUM(CustomerOrderBatchDetail.SOHQtyShipped) AS SOHQuantity")
                strSQL.AppendLine(vbTab & vbTab & ", CustomerOrderBatchDetail.ProdWHBatchBinID ")
                strSQL.AppendLine(vbTab & "FROM ")
                strSQL.AppendLine(vbTab & vbTab & "CustomerOrderBatchDetail")
                strSQL.AppendLine(vbTab & "INNER JOIN CustomerOrderLine ON CustomerOrderLine.ID = CustomerOrderBatchDetail.CustomerOrderLineID")
                strSQL.AppendLine("   INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID ")
                strSQL.AppendLine(vbTab & "WHERE CustomerOrder.BulkPickSlipID = " + lngBulkPickID.ToString)
                strSQL.AppendLine(vbTab & "GROUP BY CustomerOrderBatchDetail.ProdWHBatchBinID ")
                strSQL.AppendLine(") AS Lines ON Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID ")
                If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

            Else

                ' Non-consolidated path. The SysMessage template named ConsolidatedMessage has
                ' %V1% replaced by the other orders on the slip and is appended to each order's
                ' Instructions after a space.
                strSQL.AppendLine(" DECLARE @ConsolMessage AS NVarchar(250) ")
                strSQL.AppendLine(" SET @ConsolMessage = (SELECT Description  FROM SysMessage WHERE Name = 'ConsolidatedMessage')")
                strSQL.Append(" UPDATE CustomerOrder SET DispatchBinID = " & dsCustomerOrderBulkSlip.Tables(0).Rows(0).Item("DispatchBinID"))
                strSQL.Append(", LastUpdated = getdate() ")
                strSQL.AppendLine(", Instructions = Instructions + ' ' + ISNULL(REPLACE(@ConsolMessage,'%V1%', Lines.OtherOrders), '')")
                strSQL.AppendLine(" FROM CustomerOrder ")
                strSQL.AppendLine(" LEFT JOIN (")
                'Adding the following query so that we can derive the other order numbers for the order detail and customer service
                strSQL.AppendLine("   SELECT STUFF(ISNULL((SELECT ', '  + InnerOrder.CustomerReference FROM CustomerOrder AS InnerOrder")
                strSQL.AppendLine("   WHERE BulkPickSlipID = " & lngBulkPickID)
                strSQL.AppendLine("   AND InnerOrder.ID <> CustomerOrder.ID ")
                strSQL.AppendLine("   FOR xml PATH('')),''),1,1,'') As OtherOrders ")
                strSQL.AppendLine("   ,CustomerOrder.BulkPickSlipID")
                strSQL.AppendLine("   , CustomerOrder.ID as CustomerOrderID ")
                strSQL.AppendLine("  FROM CustomerOrder")
                strSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " & lngBulkPickID & ") AS Lines ON Lines.CustomerOrderID = CustomerOrder.ID")
                strSQL.AppendLine(" WHERE CustomerOrder.BulkPickSlipID = " + lngBulkPickID.ToString)
                strSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))
                If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

                ' The slip's notes are appended to just one order of the slip, picked by TOP 1.
                ' The Notes column is cast to NVarchar(4000) so that it can be concatenated.
                If dsCustomerOrderBulkSlip.Tables(0).Rows(0).Item("Notes").ToString <> "" Then
                    strSQL.AppendLine(" UPDATE CustomerOrder SET Notes = CAST(Notes AS NVarchar(4000)) + " & typConnection.dbcConnector.Str2SQL(dsCustomerOrderBulkSlip.Tables(0).Rows(0).Item("Notes")))
                    strSQL.AppendLine(" FROM CustomerOrder WHERE ID = (SELECT TOP 1 ID FROM CustomerOrder WHERE BulkPickSlipID = " & lngBulkPickID & ")")
                    If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                    strSQL.Clear()
                End If

                ' The bulk pick procedure runs after the dispatch bin and instructions updates, in
                ' the same transaction.
                strSQL.AppendLine(" EXEC dbo.PickBulkCustOrder " & lngBulkPickID & ", " & typServerQueue.UserID)
                If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

            End If


            ' Commitments are recalculated for every action, after the path-specific updates.
            strSQL.AppendLine(" EXEC dbo.UpdateBulkCustOrdCommitments " & lngBulkPickID)
            If blnOK Then blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)

            strSQL.Clear()

            ' Only the CustomerOrderBulkPick action sets non-cancelled orders to Picked. The
            ' consolidated path has already set them to AwaitingTransfer.
            If blnOK And typServerQueue.ActionEnum = eServerQueueAction.CustomerOrderBulkPick Then


                strSQL.AppendLine(" UPDATE CustomerOrder SET OperationalStatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Picked, ReturnTypes.NumField1, False))
                strSQL.AppendLine(" WHERE BulkPickSlipID = " & lngBulkPickID)
                strSQL.AppendLine(" AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False))

                blnOK = typConnection.dbcConnector.ExecTransaction(strSQL.ToString)
                strSQL.Clear()

            End If


            ' Consignment labels are requested only for non-consolidated actions and only when the
            ' client preference is Yes. The insert runs through ExecSQL, so its result does not
            ' change blnOK.
            If blnOK And (Not typServerQueue.ActionEnum = eServerQueueAction.CustomerOrderBulkPick_Consolidated) Then
                If clsClientPreferences.GetClientPrefDefaultID("PRINT_CONSIGN_LABELS_ON_BULK_PICK", typConnection) = clsYesNoVar.Yes(typConnection) Then

                    Dim typRequest As New cls_PrintRequest
                    typRequest.DocumentType = EnumPrintRequestDocumentType.CustomerOrder_ConsignmentLabel
                    ' The print request's document ID is the bulk slip ID, not an order ID.
                    typRequest.DocumentID = typServerQueue.ReferenceID
                    typRequest.PrinterAreaID = typServerQueue.PrinterAreaID

                    typRequest.UserID = typServerQueue.UserID

                    strSQL.AppendLine(clsPrintRequest.GetSQL_Insert_PrintRequest(typRequest, typConnection))

                    typConnection.dbcConnector.ExecSQL(strSQL.ToString)
                End If

            End If

            ' The server staging rows for the slip are deleted before commit. Their results are
            ' not checked, and only the commit result decides blnOK.
            If blnOK Then typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderBulkPick WHERE BulkPickSlipID = " & lngBulkPickID)
            If blnOK Then typConnection.dbcConnector.ExecSQL("DELETE FROM ServerCustomerOrderBulkPickBatches WHERE BulkPickSlipID = " & lngBulkPickID)
            If blnOK Then blnOK = typConnection.dbcConnector.CommitTransaction

            ' Any failure rolls back every statement since BeginTransaction, and the connector's
            ' error is logged if it recorded one.
            If blnOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End If
            End If

            ' Third-party invoices are queued only after a successful commit and when the client
            ' preference is Yes.
            If blnOK And clsClientPreferences.GetClientPrefDefaultID("PRINT_THIRD_PARTY_INVOICES_AFTER_BULK_PICK", typConnection) = clsYesNoVar.Yes(typConnection) Then
                PrintThirdPartyInvoices_ForBulkPick(typConnection, typServerQueue, lngBulkPickID)
            End If

            ' This lookup runs whether or not the commit succeeded. Because of the join on lines,
            ' an order with several mismatched lines returns several rows and is handled once per
            ' row.
            strSQL.Clear()
            strSQL.Append("SELECT CustomerOrder.ID")
            strSQL.AppendLine(", CustomerOrder.ConsignmentID")
            strSQL.AppendLine("FROM CustomerOrder")
            strSQL.AppendLine("INNER JOIN CustomerOrderLine ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID")
            strSQL.AppendLine("WHERE CustomerOrder.BulkPickSlipID = " & lngBulkPickID)
            strSQL.AppendLine("AND CustomerOrderLine.QtyShipped <> CustomerOrderLine.ChargeQuantity")

            Dim dsOrders As DataSet = typConnection.dbcConnector.GetDataSet(strSQL.ToString)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsOrders)
                Case TrueFalseErrorType.False
                    For Each dr As DataRow In dsOrders.Tables(0).Rows
                        Dim serverQueue As New cls_ServerQueue With {
                            .ReferenceTypeEnum = eServerQueueReferenceType.CustomerOrder,
                            .ReferenceID = dr("ID")
                        }
                        ' Each mismatched order is queued for repricing in the caller's shared
                        ' list and gets NeedsReAllocationFlag set.
                        lstRePriceList.Add(serverQueue)
                        strSQL.Clear()
                        strSQL.Append("UPDATE CustomerOrder Set NeedsReAllocationFlag = 1 WHERE ID = " & dr("ID"))
                        typConnection.dbcConnector.ExecSQL(strSQL.ToString)
                        ' Reservations are reallocated with a fresh, empty queue item for each
                        ' row, using the same reprice list and consignment object.
                        ProcessReAllocateReservations(New cls_ServerQueue, typConnection, lstRePriceList, typRePriceConsignment)
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    'do nothing
            End Select

            ' The result reflects the transactional steps and commit only. The print and
            ' reallocation steps after the commit do not affect it.
            Return blnOK
        Catch ex As Exception
            ' An exception anywhere rolls back the open transaction, is logged as critical, and
            ' returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function
#End Region

#Region "Private Shared Sub PrintThirdPartyInvoices_ForBulkPick(ByVal typconnection As IConnectionVars, typServerQueue As cls_ServerQueue, lBulkPickingSlipID As Long)"
    ''' <summary>
    ''' Queues one third-party invoice print request per non-cancelled order on the slip that has a
    ''' consignment, in manifest order. The manifest comes from the slip loaded by
    ''' GetCustomerOrderBulkSlip. Errors are logged and not rethrown.
    ''' </summary>
    Private Shared Sub PrintThirdPartyInvoices_ForBulkPick(ByVal typconnection As IConnectionVars, typServerQueue As cls_ServerQueue, lBulkPickingSlipID As Long)
        Try

            Dim strSQL As String = ""

            Dim lstConsignmentIDs As New List(Of Long)
            Dim lstThirdPartyIDs As New List(Of Long)

            Dim dsThirdPartyInvoices As DataSet
            Dim objCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip

            Dim typPrintRequest As New cls_PrintRequest

            objCustomerOrderBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickingSlipID, typconnection)

            strSQL &= " SELECT * FROM ( "
            strSQL &= "SELECT CustomerOrder.ID, CustomerOrder.OrderNo + CustomerOrder.BackOrderNo AS OrderNo" & vbNewLine
            ' An order's consignment is taken from the first consignment linked to any of its
            ' lines through a CN item line. When no such link exists, it falls back to the order's
            ' own ConsignmentID.
            strSQL &= ", ISNULL((SELECT TOP 1 TMS_ConsignmentLine.ConsignmentID FROM TMS_CNItemLine " & vbNewLine
            strSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            strSQL &= " WHERE TMS_CNItemLine.CustomerOrderLineID IN(SELECT ID FROM CustomerOrderLine WHERE CustomerOrderID = CustomerOrder.ID)) " & vbNewLine
            strSQL &= " , CustomerOrder.ConsignmentID  ) AS ConsignmentID " & vbNewLine
            ' OrderPosition is the lowest manifest position of the order's own consignment on the
            ' slip's manifest. An order with no line on that manifest gets NULL, which SQL Server
            ' sorts first in ascending order.
            strSQL &= " ,(SELECT min(orderposition) from TMS_ManifestLine WHERE ManifestID = " & objCustomerOrderBulkSlip.ManifestID & " AND ConsignmentID=TMS_Consignment.ID group by ConsignmentID) as OrderPosition"
            strSQL &= " FROM CustomerOrder "
            strSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = CustomerOrder.ConsignmentID "
            strSQL &= " WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickingSlipID
            strSQL &= " AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typconnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled, ReturnTypes.NumField1, False)
            ' Orders whose derived ConsignmentID is 0 or NULL are dropped in the outer query, so
            ' they never get an invoice print.
            strSQL &= " ) AS Lines where ConsignmentID <> 0 "
            strSQL &= " Order By OrderPosition "

            dsThirdPartyInvoices = typconnection.dbcConnector.GetDataSet(strSQL)
            Select Case typconnection.dbcConnector.DatasetIsEmpty(dsThirdPartyInvoices)
                Case TrueFalseErrorType.False
                    With dsThirdPartyInvoices.Tables(0)
                        For Each drLine As DataRow In .Rows

                            ' One request object is reused for every row. Each iteration
                            ' overwrites all the fields it sets before the insert SQL is built.
                            typPrintRequest.DocumentType = EnumPrintRequestDocumentType.ThirdPartyInvoice
                            typPrintRequest.DocumentID = drLine.Item("ID")
                            typPrintRequest.PrinterAreaID = typServerQueue.PrinterAreaID

                            typPrintRequest.UserID = typServerQueue.UserID

                            strSQL = clsPrintRequest.GetSQL_Insert_PrintRequest(typPrintRequest, typconnection)
                            typconnection.dbcConnector.ExecSQL(strSQL)
                        Next
                    End With
                Case TrueFalseErrorType.Error
                    typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typconnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typconnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub
#End Region

End Class
