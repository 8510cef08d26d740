' Stock-side operations on sales orders, all Shared and driven by an IConnectionVars that carries
' the database connector, the message handler and the parameters. Picking reserves stock by
' writing batch details and raising ReservedQty, moving and changing warehouse re-home an order's
' lines or header, and cancelling rolls commitments back before setting Cancelled status.
' CreateCancellingTransactions turns an order's batch details into Subtraction stock transactions
' and, when _CreateStockInWMS is set, hands on to CreateStockInWMS to reverse the principal's WMS
' stock. Both of those write their transactions with InsertStockTransactions and only then call
' UpdateStockLevels. Methods with a bWithinTxn or bUseTransaction flag either join the caller's
' open transaction or run their own, and failures go to Err_Handler or a multilingual message and
' come back as False or 0.
Imports System.Reflection.MethodBase
Imports System.Text.RegularExpressions
Imports CentralHandlerLibrary
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports DBStructure.clsCommonFunctions

Partial Public Class clsSalesOrder

    Implements AdvancedTextBox.iGetDetails

#Region "Shared WMS Stock Calls"

    ''' <summary>
    ''' Reloads the order's lines into typSalesOrder.SalesOrderLines, replacing whatever was there,
    ''' and attaches each line's batch details. It then builds one Subtraction stock transaction
    ''' under principal -1 for every batch row of an inventory line, inserts them and updates stock
    ''' levels. With bReversePick, a negated copy booked against the order's DispatchBinID goes in
    ''' ahead of each transaction. When _CreateStockInWMS is set, the WMS stock is reversed
    ''' afterwards through CreateStockInWMS. Returns True when there is nothing to write, and False
    ''' as soon as a step fails.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typSalesOrder As cls_SalesOrder,
                                                         ByVal lBinLocationID As Long,
                                                         ByVal typConnection As IConnectionVars,
                                                         Optional ByVal bReversePick As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim i As Integer = 0
            Dim dsLines As DataSet
            Dim dsBatchLines As DataSet
            Dim dvLines As DataView
            Dim dvBatchLines As DataView
            Dim typBatchDetail As cls_WMS_StockTransaction
            Dim lstBatchDetails As New List(Of cls_WMS_StockTransaction)
            Dim typProductWarehouse As cls_WMS_ProdWH
            Dim sWhere As String = ""
            Dim typCancelStock As cls_WMS_StockTransaction

            'Get the linked sales order lines
            dsLines = clsSalesOrderLine.GetSalesOrderLinesDataset(typSalesOrder.ID, typConnection, False, False, False)
            If typConnection.dbcConnector.DatasetIsEmpty(dsLines) = -1 Then
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            'And the linked batch details
            dsBatchLines = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder, typConnection, False)
            dvBatchLines = New DataView(dsBatchLines.Tables(0))
            dvLines = New DataView(dsLines.Tables(0))

            If typConnection.dbcConnector.DatasetIsEmpty(dsBatchLines) = -1 Then
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

            'Get the various lines and add them to the collection for the order
            'additionally add their batch lines to their collections
            ReDim typSalesOrder.SalesOrderLines(dsLines.Tables(0).Rows.Count - 1)
            For i = 0 To dsLines.Tables(0).Rows.Count - 1
                typSalesOrder.SalesOrderLines(i) = clsSalesOrderLine.Populate_SalesOrderLine(dsLines, i, typConnection, False)
                'Add the linked batch detail lines here
                dvBatchLines.RowFilter = "SalesOrderLineID = " & typSalesOrder.SalesOrderLines(i).ID
                For j As Integer = 0 To dvBatchLines.Count - 1
                    typSalesOrder.SalesOrderLines(i).BatchDetailLines.Add(clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvBatchLines, typConnection, j))
                Next
            Next

            'All now populated, save in the various transaction tables.
            For i = 0 To dsBatchLines.Tables(0).Rows.Count - 1
                typBatchDetail = New cls_WMS_StockTransaction
                With dsBatchLines.Tables(0).Rows(i)
                    dvLines.RowFilter = "ID = " & .Item("SalesOrderLineID")
                    typBatchDetail.PrincipalID = -1
                    typBatchDetail.ProductID = dvLines.Item(0).Item("ProductID")
                    typBatchDetail.WarehouseID = dvLines.Item(0).Item("WarehouseID")
                    ' A line with WarehouseID 0 takes the order's warehouse, so the transaction is
                    ' never booked to warehouse 0.
                    If typBatchDetail.WarehouseID = 0 Then
                        typBatchDetail.WarehouseID = typSalesOrder.WarehouseID
                    End If
                    ' Bin precedence: an explicit lBinLocationID above 0 wins, then the batch
                    ' row's own bin, and only when that is NULL the bin of the product's
                    ' WMS_ProdWH row for principal -1 in that warehouse.
                    If lBinLocationID > 0 Then
                        typBatchDetail.BinLocationID = lBinLocationID
                    ElseIf IsDBNull(.Item("BinLocationID")) Then
                        sWhere = " WHERE PrincipalID = " & -1
                        sWhere &= " AND WarehouseID = " & typBatchDetail.WarehouseID
                        sWhere &= " AND ProductID = " & typBatchDetail.ProductID
                        typProductWarehouse = clsProductWarehouse.GetWMS_ProdWH(typConnection, sWhere, False)
                        typBatchDetail.BinLocationID = typProductWarehouse.BinLocationID
                    Else
                        typBatchDetail.BinLocationID = .Item("BinLocationID")
                    End If
                    typBatchDetail.Serial_Batch = .Item("SerialBatch").ToString
                    typBatchDetail.GradeID = .Item("GradeID")
                    If Not IsDBNull(.Item("UseByDate")) Then
                        typBatchDetail.UseByDate = .Item("UseByDate")
                    End If
                    If Not IsDBNull(.Item("MfgDate")) Then
                        typBatchDetail.MfgDate = .Item("MfgDate")
                    End If
                    ' Two quantities are kept: Qty comes from SOHQtyShipped, while TransactionQty
                    ' comes from QtyShipped and is paired with the line's ProductUOMID set below.
                    typBatchDetail.Qty = .Item("SOHQtyShipped")
                    typBatchDetail.TransactionDate = Now()
                    typBatchDetail.DocumentDate = typSalesOrder.DespatchDate
                    typBatchDetail.TransactionType = StockTransType.Subtraction
                    typBatchDetail.ReferenceID = typSalesOrder.ID
                    typBatchDetail.UserID = typConnection.chlHandler.UserID()
                    typBatchDetail.UOMID = dvLines.Item(0).Item("ProductUOMID")
                    typBatchDetail.TransactionQty = .Item("QtyShipped")
                    typBatchDetail.PackageID = .Item("PackageID")
                    typBatchDetail.ReferenceDetailLineID = .Item("ID")
                End With
                ' Val of ToString turns a NULL flag into 0, so a line counts as inventory unless
                ' either NonInventoryItem or NonInventory holds a non-zero value. Non-inventory
                ' lines produce no transaction at all.
                If (Val(dvLines.Item(0).Item("NonInventoryItem").ToString) = 0) And (Val(dvLines.Item(0).Item("NonInventory").ToString) = 0) Then
                    If bReversePick Then
                        ' For a reverse pick the Clone is negated and moved to the dispatch bin,
                        ' and it is added before the original. Example: 5 shipped from bin B gives
                        ' a Subtraction of -5 at DispatchBinID, then a Subtraction of 5 at bin B.
                        typCancelStock = typBatchDetail.Clone
                        typCancelStock.Qty *= -1
                        typCancelStock.TransactionQty *= -1
                        typCancelStock.BinLocationID = typSalesOrder.DispatchBinID
                        lstBatchDetails.Add(typCancelStock)
                    End If
                    lstBatchDetails.Add(typBatchDetail)
                End If
            Next

            ' Stock levels are only touched when the insert succeeded. An empty list counts as
            ' success, so the WMS step below can still run.
            If lstBatchDetails.Count > 0 Then
                bResult = clsStockTransaction.InsertStockTransactions(lstBatchDetails, typConnection)
                If bResult Then
                    bResult = clsProductWarehouseBatchBin.UpdateStockLevels(lstBatchDetails, typConnection, False, False, False)
                End If
            Else
                bResult = True
            End If

            'Now do the stock in WMS in case we are reversing the concession stock take 
            If bResult AndAlso typSalesOrder._CreateStockInWMS Then
                bResult = CreateStockInWMS(typSalesOrder,
                                           typConnection,
                                           True)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult

    End Function

#End Region

#Region "Pick sales order"

    ''' <summary>
    ''' Moves an order to Picking after checking that no record lock is held on it. When the
    ''' warehouse's OperatorPickFlag is No, the pick is done automatically: shipped quantities are
    ''' set to ordered and one batch detail per line is written against the product's default bin.
    ''' The matching batch-bin rows then have their ReservedQty raised. With bWithinTxn, messages go
    ''' into sErrorMsg instead of being shown, and the SQL joins the caller's open transaction.
    ''' </summary>
    Public Shared Function PickSalesOrder(ByVal lSalesOrderID As Long,
                                          ByVal lWarehouseID As Long,
                                          ByVal sOrderNo As String,
                                          ByVal bWithinTxn As Boolean,
                                          ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
                                          Optional ByRef bDatabaseError As Boolean = False,
                                          Optional ByRef sErrorMsg As String = "") As Boolean

        Dim bResult As Boolean
        Try
            Dim sSQL As String = ""
            Dim sLockTypeString As String = ""
            Dim dsLock As DataSet
            Dim typWarehouse As cls_WMS_Warehouse

            ' The lock type ID is looked up once and cached in the shared _lLockTypeID; a value of
            ' 0 means it has not been fetched yet.
            If _lLockTypeID = 0 Then _lLockTypeID = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.Numeric, eRecordLockType.SalesOrder, SearchParam_SortByTypes.FixedValue).ToString)
            Dim typRecordLock As cls_RecordLock = clsRecordLock.Populate(_lLockTypeID, lSalesOrderID, typConnection, "")

            'Check if sales order is currently locked.
            If clsRecordLock.CheckLock(typRecordLock, False, typConnection, sLockTypeString, "", False, False, 0) = TrueFalseErrorType.True Then
                If bWithinTxn Then
                    sErrorMsg = typConnection.chlHandler.GetMLMessage("clsSalesOrder_1", sOrderNo, sLockTypeString)
                Else
                    typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_1", MsgBoxStyle.Exclamation, sOrderNo, sLockTypeString)
                End If
                Return False
            End If
            'If the warehouse has the single pick batch method installed, then no need to list what to pick.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, lWarehouseID, False, False)
            ' When OperatorPickFlag is not No, this whole block is skipped and only the status
            ' UPDATE below runs.
            If typWarehouse.OperatorPickFlag = YesNoType.No Then
                ' An automatic pick needs the warehouse's SingleBinProduct to be non-zero;
                ' otherwise clsSalesOrder_3 is raised and nothing is written.
                If typWarehouse.SingleBinProduct = 0 Then
                    If bWithinTxn Then
                        sErrorMsg = typConnection.chlHandler.GetMLMessage("clsSalesOrder_3", sOrderNo)
                    Else
                        typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_3", MsgBoxStyle.Exclamation, sOrderNo)
                    End If
                    Return False
                End If
                ' Finds the order's lines whose product traceability parameter has Yes in
                ' NumField1, NumField2 or NumField3. Any such line blocks the automatic pick (case
                ' False below), while an empty result falls through to the writes.
                sSQL = "SELECT SalesOrderLine.ID FROM SalesOrderLine "
                sSQL &= " INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID "
                sSQL &= " INNER JOIN Param AS P_Trace ON P_Trace.ID = Product.TraceabilityID "
                sSQL &= " WHERE (P_Trace.NumField1 = " & clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)
                sSQL &= " OR P_Trace.NumField2 = " & clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)
                sSQL &= " OR P_Trace.NumField3 = " & clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID) & ")"
                sSQL &= " AND SalesOrderLine.SalesOrderID = " & lSalesOrderID
                dsLock = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsLock)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return False

                    Case TrueFalseErrorType.False
                        If bWithinTxn Then
                            sErrorMsg = typConnection.chlHandler.GetMLMessage("clsSalesOrder_2", sOrderNo)
                        Else
                            typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_2", MsgBoxStyle.Exclamation, sOrderNo)
                        End If
                        Return False

                End Select

                ' Three statements, joined by vbCrLf, run as one batch, and their order matters.
                ' The QtyShipped update must come first so that the INSERT ... SELECT copies the
                ' new quantities. The reservation update must come last so its SUM sees the
                ' inserted rows.
                sSQL = " UPDATE SalesOrderLine "
                sSQL &= "   SET QtyShipped = QtyOrdered"
                sSQL &= "    , SOHQtyShipped = SOHQtyOrdered "
                sSQL &= "  WHERE SalesOrderID = " & lSalesOrderID & vbCrLf
                sSQL &= " INSERT INTO SalesOrderBatchDetail "
                sSQL &= "  (SalesOrderID, SalesOrderLineID, ProdWHBatchBinID, QtyShipped, SOHQtyShipped, ProductID, SerialBatch) "
                sSQL &= " SELECT " & lSalesOrderID & " AS SalesOrderID "
                sSQL &= ", SalesOrderLine.ID "
                ' A line whose product has no batch-bin row at the default bin of its WMS_ProdWH
                ' row gets ProdWHBatchBinID 0 instead of NULL.
                sSQL &= ", CASE WHEN WMS_ProdWHBatchBin.ID IS NULL THEN "
                sSQL &= "       0 "
                sSQL &= "  ELSE "
                sSQL &= "       WMS_ProdWHBatchBin.ID "
                sSQL &= "  END AS ProdWHBatchBinID "
                sSQL &= ", SalesOrderLine.QtyShipped "
                sSQL &= ", SalesOrderLine.SOHQtyShipped "
                sSQL &= ", SalesOrderLine.ProductID "
                sSQL &= ", '' AS SerialBatch "
                sSQL &= " FROM SalesOrderLine "
                sSQL &= " LEFT JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID "
                sSQL &= " LEFT JOIN WMS_ProdWH ON (WMS_ProdWH.ProductID = SalesOrderLine.ProductID "
                sSQL &= "   AND WMS_ProdWH.WarehouseID = SalesOrder.WarehouseID "
                sSQL &= "   AND WMS_ProdWH.PrincipalID = " & -1 & ")"
                sSQL &= " LEFT JOIN WMS_ProdWHBatchBin ON ("
                sSQL &= "       WMS_ProdWHBatchBin.PrincipalID = " & -1
                sSQL &= "   AND WMS_ProdWHBatchBin.WarehouseID = SalesOrder.WarehouseID "
                sSQL &= "   AND WMS_ProdWHBatchBin.ProductID = SalesOrderLine.ProductID "
                sSQL &= "   AND WMS_ProdWHBatchBin.BinLocationID = WMS_ProdWH.BinLocationID "
                sSQL &= " ) "
                sSQL &= " WHERE SalesOrderLine.SalesOrderID = " & lSalesOrderID & vbCrLf
                ' Reservations are summed per ProdWHBatchBinID over every batch detail row of the
                ' order. Example: two lines of 3 and 4 on the same bin row raise its ReservedQty
                ' by 7.
                sSQL &= " UPDATE WMS_ProdWHbatchBin "
                sSQL &= "   SET ReservedQty = ReservedQty + Lines.SOHQtyShipped "
                sSQL &= " FROM WMS_ProdWHBatchBin INNER JOIN ( "
                sSQL &= "       SELECT SUM(SOHQtyShipped) AS SOHQtyShipped "
                sSQL &= "            , SalesOrderBatchDetail.ProdWHBatchBinID "
                sSQL &= "       FROM SalesOrderBatchDetail "
                sSQL &= "       WHERE SalesOrderID = " & lSalesOrderID
                sSQL &= "       GROUP BY ProdWHBatchBinID "
                sSQL &= " ) AS Lines ON Lines.ProdWHBatchBinID = WMS_ProdWHBatchBin.ID " & vbCrLf
            End If

            ' Always appended. For an operator-pick warehouse this is the only statement executed.
            sSQL &= " UPDATE SalesOrder "
            sSQL &= "   SET OperationalStatusID = " & clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Picking, typConnection)
            sSQL &= "     , LastUserID = " & typConnection.chlHandler.UserID
            sSQL &= "     , LastUpdated = GetDate() "
            sSQL &= " WHERE ID = " & lSalesOrderID & vbCrLf

            ' Inside a caller's transaction the SQL only joins it; otherwise CompleteTransaction
            ' runs it on its own.
            If bWithinTxn Then
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bResult = CompleteTransaction(typConnection, sSQL)
            End If
            ' bDatabaseError is only set here, so the early validation returns leave it at the
            ' value the caller passed in.
            bDatabaseError = Not bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult

    End Function

#End Region

#Region "MoveSalesOrder"

    ''' <summary>
    ''' Moves the listed lines of an order to another warehouse. This is only allowed while the
    ''' order is on CreditHold or Ready, and every line's product must be valid in the new
    ''' warehouse. The line move and a timestamp update on the order run in one transaction that is
    ''' rolled back on any failure. Outcomes are reported through messages, since the Sub returns
    ''' nothing.
    ''' </summary>
    Public Shared Sub MoveSalesOrderLines(ByVal lSalesOrderID As Long,
                                         ByVal lstLines As List(Of Long),
                                         ByVal lNewWarehouseID As Long,
                                         ByVal typConnection As IConnectionVars)

        Try
            Dim sSQL As String = ""
            Dim bSuccess As Boolean = False
            Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, True)
            Dim i As Integer
            Dim j As Integer
            Dim dsBatchLines As DataSet
            Dim dvBatchLines As DataView
            Dim typBatchLine As cls_SalesOrderBatchDetail

            ' Any other operational status stops the move with MoveSalesOrder_1 before anything is
            ' loaded.
            Select Case CType(clsSalesOrderPhysicalStatusVariables.GetEnumValue(typSalesOrder.OperationalStatusID, typConnection), eSalesOrdPhysicalStatus)
                Case eSalesOrdPhysicalStatus.CreditHold, eSalesOrdPhysicalStatus.Ready
                    'As expected!
                Case Else
                    typConnection.chlHandler.MLMsg_Handler("MoveSalesOrder_1", MsgBoxStyle.Exclamation)
                    Return
            End Select
            'Get the lines on the order
            typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lstLines, typConnection)
            dsBatchLines = clsSalesOrderBatchDetail.GetSalesOrderBatchDetails(typSalesOrder, typConnection, False)
            dvBatchLines = New DataView(dsBatchLines.Tables(0))
            'Populate the batchdetail lines on each order.
            For i = 0 To typSalesOrder.SalesOrderLines.Count - 1
                dvBatchLines.RowFilter = "SalesOrderLineID = " & typSalesOrder.SalesOrderLines(i).ID
                For j = 0 To dvBatchLines.Count - 1
                    typBatchLine = clsSalesOrderBatchDetail.Populate_SalesOrderBatchDetail(dvBatchLines, typConnection, j)
                    typSalesOrder.SalesOrderLines(i).BatchDetailLines.Add(typBatchLine)
                Next
            Next

            ' An empty line list is reported with MoveSalesOrder_2, and nothing is written.
            If typSalesOrder.SalesOrderLines.Count = 0 Then
                typConnection.chlHandler.MLMsg_Handler("MoveSalesOrder_2", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            'Check that the given warehouse has all products for the allocation
            For i = 0 To typSalesOrder.SalesOrderLines.Count - 1
                With typSalesOrder.SalesOrderLines(i)
                    If Not clsProductWarehouse.IsValidProductInProdWH(.ProductID, lNewWarehouseID, typConnection, False) Then
                        Dim sProductCode As String = ""
                        Call New clsProduct().GetDetails(.ProductID,
                                                             sProductCode,
                                                             "",
                                                             "",
                                                             "",
                                                             AdvancedTextBox.eSearchField.ProductCode,
                                                             typConnection.chlHandler)
                        typConnection.chlHandler.MLMsg_Handler("MoveSalesOrder_3", MsgBoxStyle.Exclamation, sProductCode)
                        Exit Sub
                    End If
                End With
            Next

            ' The transaction starts only after all checks have passed, so a refusal leaves no
            ' open transaction behind.
            typConnection.dbcConnector.BeginTransaction()

            bSuccess = clsSalesOrderLine.MoveSalesOrderLines(typSalesOrder, lNewWarehouseID, typConnection)
            If bSuccess Then
                sSQL &= " UPDATE SalesOrder "
                sSQL &= "   SET LastUserID = " & typConnection.chlHandler.UserID()
                sSQL &= " , LastUpdated = GetDate() "
                sSQL &= ", OrderChangedDate = GetDate()"
                sSQL &= " WHERE ID = " & lSalesOrderID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Any failing step, including the commit itself, rolls back. The connector error is
            ' then reported and cleared so that it does not surface again on a later call.
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
        End Try

    End Sub

#End Region

#Region "ChangeSalesOrderWarehouse"

    ''' <summary>
    ''' Changes only the order header's WarehouseID, without moving any stock. The order's current
    ''' operational status and warehouse must still equal lExpectedStatusID and lOldWarehouseID,
    ''' which protects against the order having changed since the caller read it. A fully invoiced
    ''' order needs a Yes from the user. An order that is not found returns False with no message.
    ''' </summary>
    Public Shared Function ChangeSalesOrderWarehouse(ByVal lSalesOrderID As Long,
                                                     ByVal lOldWarehouseID As Long,
                                                     ByVal lExpectedStatusID As Long,
                                                     ByVal lNewWarehouseID As Long,
                                                     ByVal typConnection As IConnectionVars) As Boolean

        Try
            Dim dsData As DataSet
            Dim sSQL As String = "SELECT OperationalStatusID, FinancialStatusID, WarehouseID FROM SalesOrder WHERE ID = " & lSalesOrderID

            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    With dsData.Tables(0).Rows(0)
                        ' Both conditions are checked, so a change of either the status or the
                        ' warehouse refuses the update with clsSalesOrder_10.
                        If .Item("OperationalStatusID") <> lExpectedStatusID Or _
                            (.Item("WarehouseID") <> lOldWarehouseID) Then
                            typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_10", MsgBoxStyle.Exclamation)
                            Return False
                        End If
                        ' For a fully invoiced order the user is asked to confirm, and answering
                        ' No returns False with no change.
                        If .Item("FinancialStatusID") = eSalesOrdFinancialStatus.SalesOrderInvoicedComplete Then
                            If typConnection.chlHandler.MLMsg_Handler("clsSalesOrder_11", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                                Return False
                            End If
                        End If
                    End With
            End Select


            ' This statement runs in its own transaction through CompleteTransaction, and its
            ' result is returned directly.
            sSQL = "UPDATE SalesOrder SET WarehouseID = " & lNewWarehouseID &
                    " WHERE ID = " & lSalesOrderID

            Return CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region "GetSQL_PackageExtraJoins"

    ''' <summary>
    ''' Builds an INNER JOIN clause for a query over WMS_ProdWHBatchBin. The clause wraps
    ''' GetSQL_UnpackagedStock as JoinTable and matches on product, principal, warehouse, bin, batch
    ''' and both dates. Only batch-bin rows with unpackaged stock for this order and warehouse are
    ''' kept. The caller splices the returned text into its own SELECT.
    ''' </summary>
    Public Shared Function GetSQL_PackageExtraJoins(ByVal lSalesOrderID As Long,
                                                    ByVal lWarehouseID As Long,
                                                    ByVal typConnection As IConnectionVars) As String

        Dim sSQL As String = ""
        Try

            'Bring across unpackaged batchBin lines to allow for packaging. 
            sSQL = "INNER JOIN ( " & vbCrLf
            sSQL &= GetSQL_UnpackagedStock(lSalesOrderID, lWarehouseID, typConnection)
            sSQL &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbCrLf
            sSQL &= " AND JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbCrLf
            sSQL &= " AND JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbCrLf
            sSQL &= " AND JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbCrLf
            sSQL &= " AND JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbCrLf
            ' NULL = NULL is not true in SQL, so the dates are matched either by equality or by
            ' both being NULL; without this, batches without dates would never join.
            sSQL &= " AND (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate OR (JoinTable.UseByDate IS NULL AND WMS_ProdWHBatchBin.UseByDate IS NULL)) "
            sSQL &= " AND (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate OR (JoinTable.MfgDate IS NULL AND WMS_ProdWHBatchBin.MfgDate IS NULL)) "
            ' Because this sits in the ON condition, JoinTable rows with zero quantity drop out of
            ' the inner join.
            sSQL &= " AND JoinTable.Quantity <> 0 " & vbCrLf

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

#End Region

    ''' <summary>
    ''' Moves the order's shipped stock into the WMS warehouse (or, with bReverse, back out of it)
    ''' under the customer's principal (_WMSPrincipalID): one transaction for each batch line of
    ''' the order, on the principal's WMS product (Product.WMSProductID) in the order's warehouse,
    ''' into the bin of that product warehouse, for the batch line's stock quantity shipped; then
    ''' the stock levels follow. This is the stock CheckStockLevelsInWMSForReversal checks. In the
    ''' caller's open transaction. False on a failure; True when there is nothing to move.
    ''' </summary>
    Private Shared Function CreateStockInWMS(ByVal typSalesOrder As cls_SalesOrder, ByVal typConnection As IConnectionVars, ByVal bReverse As Boolean) As Boolean
        Try
            ' Only batch rows with a non-zero SOHQtyShipped whose product has a WMSProductID above
            ' 0 are taken. The LEFT JOIN yields bin 0 when the principal's WMS product has no
            ' WMS_ProdWH row in the order's warehouse.
            Dim sSQL As String = " SELECT [SalesOrderBatchDetail].[ID], [SalesOrderBatchDetail].[SerialBatch], [SalesOrderBatchDetail].[GradeID], [SalesOrderBatchDetail].[UseByDate] " &
                                 " , [SalesOrderBatchDetail].[MfgDate], [SalesOrderBatchDetail].[SOHQtyShipped], [SalesOrderLine].[ProductUOMID], [SalesOrderBatchDetail].[QtyShipped] " &
                                 " , [Product].[WMSProductID], ISNULL([WMS_ProdWH].[BinLocationID], 0) AS [BinLocationID] " &
                                 " FROM [SalesOrderBatchDetail] INNER JOIN [SalesOrderLine] ON [SalesOrderLine].[ID] = [SalesOrderBatchDetail].[SalesOrderLineID] " &
                                 " INNER JOIN [Product] ON [Product].[ID] = [SalesOrderLine].[ProductID] " &
                                 " LEFT JOIN [WMS_ProdWH] ON [WMS_ProdWH].[ProductID] = [Product].[WMSProductID] AND [WMS_ProdWH].[WarehouseID] = @WarehouseID" &
                                 "      AND [WMS_ProdWH].[PrincipalID] = @PrincipalID" &
                                 " WHERE [SalesOrderLine].[SalesOrderID] = @SalesOrderID AND [SalesOrderBatchDetail].[SOHQtyShipped] <> 0 AND [Product].[WMSProductID] > 0 "
            Dim dtsBatches As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@WarehouseID", typSalesOrder.WarehouseID}, {"@PrincipalID", typSalesOrder._WMSPrincipalID}, {"@SalesOrderID", typSalesOrder.ID}})
            ' No rows returns True, so an order without WMS products passes through unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsBatches)
                Case TrueFalseErrorType._Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType._True
                    Return True
            End Select
            ' One sign drives both quantities and the choice of transaction type, so a reversal is
            ' the exact mirror of a receipt.
            Dim dSign As Double = If(bReverse, -1, 1)
            Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
            For Each drBatch As DataRow In dtsBatches.Tables(0).Rows
                Dim typTransaction As New cls_WMS_StockTransaction
                With typTransaction
                    .PrincipalID = typSalesOrder._WMSPrincipalID
                    .ProductID = CLng(drBatch("WMSProductID"))
                    .WarehouseID = typSalesOrder.WarehouseID
                    .BinLocationID = CLng(drBatch("BinLocationID"))
                    .Serial_Batch = drBatch("SerialBatch").ToString
                    ' Val of ToString turns a NULL GradeID or ProductUOMID into 0 instead of
                    ' throwing.
                    .GradeID = CLng(Val(drBatch("GradeID").ToString))
                    If Not IsDBNull(drBatch("UseByDate")) Then .UseByDate = CDate(drBatch("UseByDate"))
                    If Not IsDBNull(drBatch("MfgDate")) Then .MfgDate = CDate(drBatch("MfgDate"))
                    ' Example: SOHQtyShipped 12 with bReverse gives Qty -12 and type
                    ' REVERSEDESPATCH; without bReverse it gives 12 and STOCKRECEIPT.
                    .Qty = CDec(dSign * Val(drBatch("SOHQtyShipped").ToString))
                    .TransactionQty = dSign * Val(drBatch("QtyShipped").ToString)
                    .UOMID = CLng(Val(drBatch("ProductUOMID").ToString))
                    .TransactionDate = Now()
                    .DocumentDate = typSalesOrder.DespatchDate
                    .TransactionType = If(bReverse, StockTransType.REVERSEDESPATCH, StockTransType.STOCKRECEIPT)
                    .ReferenceID = typSalesOrder.ID
                    .ReferenceDetailLineID = CLng(drBatch("ID"))
                    .UserID = typConnection.chlHandler.UserID()
                End With
                lstTransactions.Add(typTransaction)
            Next
            ' Stock levels are updated only after every transaction row was inserted.
            Dim bResult As Boolean = clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection)
            If bResult Then bResult = clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, False, False, False)
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Only reached after an exception has been reported.
        Return False
    End Function

    ''' <summary>
    ''' Cancels the sales order: its commitments come off stock under its current status and its
    ''' operational and financial status become Cancelled. An order already cancelled is refused
    ''' (with a message unless bSilent). With bWithinTxn the SQL runs in the caller's open
    ''' transaction, otherwise in its own. True when the order is cancelled.
    ''' </summary>
    Public Shared Function CancelSalesOrder(ByVal lSalesOrderID As Long, ByVal typConnection As IConnectionVars, ByVal bWithinTxn As Boolean, ByVal bSilent As Boolean) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim typSalesOrder As cls_SalesOrder = GetSalesOrder(lSalesOrderID, typConnection, True)
            ' An ID of 0 is taken as order not found and returns False without a message.
            If typSalesOrder.ID = 0 Then Return False
            Dim lCancelledOpStatusID As Long = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Cancelled, typConnection)
            If typSalesOrder.OperationalStatusID = lCancelledOpStatusID Then
                If Not bSilent Then typConnection.chlHandler.MLMsg_Handler("CancelSalesOrder_1", MsgBoxStyle.Exclamation)
                Return False
            End If
            ' The Cancelled financial status ID is resolved from the SALES_ORDER_FINANCIAL_STATUS
            ' parameters by value, while the operational one comes from
            ' clsSalesOrderPhysicalStatusVariables.
            Dim lCancelledFinStatusID As Long = typConnection.prmParameters.GetParamID("SALES_ORDER_FINANCIAL_STATUS", SearchParam_Types.Value, eSalesOrdFinancialStatus.Cancelled,
                                                                                      SearchParam_SortByTypes.SortBy_Value)
            ' The commitment rollback SQL for the order's current status runs first in the same
            ' batch as the status change. Releasing stock and marking the order Cancelled
            ' therefore succeed or fail together.
            Dim sSQL As String = clsSalesOrderLine.GetSQL_RollbackCommitments(lSalesOrderID, 0, typSalesOrder.OperationalStatusID, typConnection, True, False) & vbNewLine
            sSQL &= " UPDATE [SalesOrder] SET [OperationalStatusID] = @OpStatusID, [FinancialStatusID] = @FinStatusID, [LastUserID] = @UserID, [LastUpdated] = GETDATE() WHERE [ID] = @ID "
            Dim htParameters As New Hashtable From {{"@OpStatusID", lCancelledOpStatusID}, {"@FinStatusID", lCancelledFinStatusID},
                                                    {"@UserID", typConnection.chlHandler.UserID()}, {"@ID", lSalesOrderID}}
            ' Inside a caller's transaction the result is returned as is, with no rollback or
            ' error report; both are left to the caller.
            If bWithinTxn Then Return typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            bResult = typConnection.dbcConnector.BeginTransaction()
            If bResult Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL, htParameters)
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            ' A failure at begin, execute or commit rolls back, and the connector error is
            ' reported once and then cleared.
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Only a transaction this method opened is rolled back; a caller's transaction is left
            ' for the caller to handle.
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Raises the return consignment of the sales order: picked up from the order's destination
    ''' (its receiver, address, contact and area) on the order's delivery date and taken back to the
    ''' order's warehouse (the warehouse's sender / receiver), for the debtor, referenced by the
    ''' order number, with a line for each order line (its quantity as items, its product and
    ''' description); both statuses Raised. lReturnRequestID, when set, links the return request.
    ''' bBookingSystem and bUseTransaction (the caller's open transaction) are handed on to
    ''' clsConsignment.InsertConsignment. The new consignment's ID, 0 on a failure.
    ''' </summary>
    Public Shared Function CreateReturnConsignment(ByVal typSalesOrder As cls_SalesOrder, ByVal bBookingSystem As Boolean, ByVal bUseTransaction As Boolean,
                                                   ByVal typConnection As IConnectionVars, ByVal lReturnRequestID As Long) As Long
        Try
            Dim typWarehouse As cls_WMS_Warehouse = clsWarehouse_Cached.GetWarehouse(typSalesOrder.WarehouseID, typConnection)
            Dim typReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(typWarehouse.SenderReceiverID, typConnection)
            Dim typConsignment As New cls_TMS_Consignment
            With typConsignment
                .Consignment_Date = Today
                .Consignment_Reference = typSalesOrder.OrderNo
                .DebtorID = typSalesOrder.CustomerID
                ' Roles are swapped from the sales order: the order's destination becomes the
                ' consignment's sender, and the warehouse's sender/receiver becomes the receiver.
                .SenderID = typSalesOrder.DestinationID
                .SenderName = typSalesOrder.DestinationName
                .SenderContactName = typSalesOrder.DestinationContactName
                .SenderTelephoneNo = typSalesOrder.DestinationTelephoneNo
                .SenderAddress = typSalesOrder.DestinationAddress
                .SenderAddressID = typSalesOrder.DestinationAddressID
                .SenderAreaID = typSalesOrder.DestinationAreaID
                .SenderManAddress = typSalesOrder.DestinationManAddress
                .PickupFlag = 1
                ' When the order has no DeliveryDate, pickup falls back to today, and delivery is
                ' set to the same day as pickup.
                .PickupDate = If(typSalesOrder.DeliveryDate = Nothing, Today, typSalesOrder.DeliveryDate)
                .ReceiverID = typReceiver.ID
                .ReceiverName = typReceiver.Name
                .ReceiverContactName = typReceiver.ContactPerson
                .ReceiverAddress = typReceiver.Address
                .ReceiverAddressID = typReceiver.Address.ID
                .ReceiverAreaID = typReceiver.PickupDeliveryAreaID
                .DeliveryFlag = 1
                .DeliveryDate = .PickupDate
                .ReturnRequestID = lReturnRequestID
                ' GetValue returns the Raised status as an ID, and Val with CLng turns it into the
                ' Long the consignment needs.
                .FinancialStatusID = CLng(Val(clsConsignmentFinancialStatusVar.GetValue(eConsignFinStatus.Raised, ReturnTypes.ID, typConnection)))
                .PhysicalStatusID = CLng(Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.Raised, ReturnTypes.ID, typConnection)))
                .EnteredByID = typConnection.chlHandler.UserID
                .DateEntered = Now()
                .LastUserID = typConnection.chlHandler.UserID
                .LastUpdated = Now()
                Dim lstLines As New List(Of cls_TMS_ConsignmentLine)
                ' A missing line array gives a consignment with no lines; it is not treated as an
                ' error.
                If typSalesOrder.SalesOrderLines IsNot Nothing Then
                    For Each typLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                        If typLine Is Nothing Then Continue For
                        ' Line numbers count the lines actually added, so skipped Nothing entries
                        ' leave no gaps. Example: lines A, Nothing, B are numbered "1" and "2".
                        ' Items takes QtyOrdered, not the shipped quantity.
                        lstLines.Add(New cls_TMS_ConsignmentLine With {.LineNumber = CStr(lstLines.Count + 1), .ProductID = typLine.ProductID,
                                                                        .Items = CDec(typLine.QtyOrdered), .Description = typLine._ProductDesc})
                    Next
                End If
                .ConsignmentLines = lstLines.ToArray
            End With
            ' The consignment's ID is returned only when InsertConsignment succeeds; every other
            ' path ends in 0.
            If clsConsignment.InsertConsignment(typConsignment, typConnection, bUseTransaction, bBookingSystem) Then Return typConsignment.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

End Class
