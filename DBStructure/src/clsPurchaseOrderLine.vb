Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

''' <summary>
''' The lines of a purchase order ([PurchaseOrderLine]): read with their product and unit details
''' for the order's PurchaseOrderLines and its printed documents, and saved with the order.
''' </summary>
Public Class clsPurchaseOrderLine

    ''' <summary>
    ''' The SELECT of the lines with product and unit columns, as a derived table named
    ''' PurchaseOrderLine, so sCondition (its own WHERE / ORDER BY) can name its columns.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseOrderLine(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = " SELECT * FROM ( SELECT [PurchaseOrderLine].* "
        sSQL &= ", [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDescription] "
        sSQL &= ", [Product].[TraceabilityID], [Product].[ProductGroupID], [Product].[NonInventoryItem] AS [NonInventory] "
        sSQL &= ", [Product].[COARequired], [Product].[MandQARelease] "
        sSQL &= ", [ProductUOM].[UOMID], [ProductUOM].[ConversionQty] AS [UOMConvQty], [P_UOM].[Code] AS [ProductUOMCode] "
        sSQL &= " FROM [PurchaseOrderLine] "
        sSQL &= " LEFT JOIN [Product] ON [Product].[ID] = [PurchaseOrderLine].[ProductID] "
        sSQL &= " LEFT JOIN [ProdAltUOM] AS [ProductUOM] ON [ProductUOM].[ID] = [PurchaseOrderLine].[ProductUOMID] "
        sSQL &= " LEFT JOIN [Param] AS [P_UOM] ON [P_UOM].[ID] = [ProductUOM].[UOMID] "
        sSQL &= " ) AS [PurchaseOrderLine] " & sCondition
        Return sSQL
    End Function

    ''' <summary>
    ''' The lines of the order in line order, for the grid or document sGridName names; a sundry
    ''' order's lines (bIsSundryOrder) need not name a product. Nothing when the query fails.
    ''' </summary>
    Public Shared Function GetPurchaseOrderLines(ByVal lPurchaseOrderID As Long, ByVal bIsSundryOrder As Boolean, ByVal typConnection As IConnectionVars, Optional ByVal sGridName As String = "") As DataView
        Try
            Dim sCondition As String = " WHERE [PurchaseOrderID] = @PurchaseOrderID"
            If Not bIsSundryOrder Then sCondition &= " AND [ProductID] > 0 "
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PurchaseOrderLine(typConnection, sCondition & " ORDER BY [ID] "), "Table", New Hashtable From {{"@PurchaseOrderID", lPurchaseOrderID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) = TrueFalseErrorType._Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return New DataView(dtsLines.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The line of row iRow of the view (a blank line when there is none); looked-up columns fill
    ''' the members of the same name with a leading underscore.
    ''' </summary>
    Public Shared Function Populate_PurchaseOrderLine(ByVal dtvLines As DataView, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderLine
        Dim typLine As New cls_PurchaseOrderLine
        Try
            If dtvLines IsNot Nothing AndAlso dtvLines.Count > iRow Then
                Fill_PurchaseOrderLine(typLine, dtvLines(iRow).Row)
                typLine._OrigQtyReceived = CDec(typLine.QtyReceived)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>The line with this ID (a blank line when there is none); bIncludeBatchDetails adds its batch lines.</summary>
    Public Shared Function GetPurchaseOrderLine(ByVal lPurchaseOrderLineID As Long, ByVal bIncludeBatchDetails As Boolean, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderLine
        Dim typLine As New cls_PurchaseOrderLine
        Try
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_PurchaseOrderLine(typConnection, " WHERE [ID] = @ID"), "Table", New Hashtable From {{"@ID", lPurchaseOrderLineID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsLines) <> TrueFalseErrorType._False Then Return typLine
            typLine = Populate_PurchaseOrderLine(New DataView(dtsLines.Tables(0)), typConnection, 0)
            If bIncludeBatchDetails Then
                Dim dtvBatches As DataView = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typLine.PurchaseOrderID, typConnection)
                If dtvBatches IsNot Nothing Then
                    dtvBatches.RowFilter = "PurchaseOrderLineID = " & typLine.ID
                    For iBatch As Integer = 0 To dtvBatches.Count - 1
                        typLine.BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(dtvBatches, typConnection, iBatch))
                    Next
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typLine
    End Function

    ''' <summary>
    ''' Replaces the order's PurchaseOrderLines with its stored lines, each with its batch lines
    ''' unless bLinesOnly. False when the lines could not be read.
    ''' </summary>
    Public Shared Function PopulatePurchaseOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars, Optional ByVal bLinesOnly As Boolean = False) As Boolean
        Try
            Dim dtvLines As DataView = GetPurchaseOrderLines(typPurchaseOrder.ID, True, typConnection)
            If dtvLines Is Nothing Then Return False
            Dim dtvBatches As DataView = Nothing
            If Not bLinesOnly Then dtvBatches = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection)
            typPurchaseOrder.PurchaseOrderLines = New List(Of cls_PurchaseOrderLine)
            For iRow As Integer = 0 To dtvLines.Count - 1
                Dim typLine As cls_PurchaseOrderLine = Populate_PurchaseOrderLine(dtvLines, typConnection, iRow)
                If dtvBatches IsNot Nothing Then
                    dtvBatches.RowFilter = "PurchaseOrderLineID = " & typLine.ID
                    For iBatch As Integer = 0 To dtvBatches.Count - 1
                        typLine.BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(dtvBatches, typConnection, iBatch))
                    Next
                End If
                typPurchaseOrder.PurchaseOrderLines.Add(typLine)
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Saves the order's lines and their batch lines in the caller's open transaction: a line
    ''' marked _IsDeleted is deleted with its batch lines, a new one is inserted (taking its new
    ''' ID), the others are updated. False on the first failure.
    ''' </summary>
    Public Shared Function SavePurchaseOrderLines(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If typPurchaseOrder.PurchaseOrderLines Is Nothing Then Return True
            For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                If typLine._IsDeleted Then
                    If typLine.ID > 0 Then
                        If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM PurchaseOrderBatchDetail WHERE PurchaseOrderLineID = @ID", New Hashtable From {{"@ID", typLine.ID}}) Then Return False
                        If Not typConnection.dbcConnector.ExecTransaction("DELETE FROM PurchaseOrderLine WHERE ID = @ID", New Hashtable From {{"@ID", typLine.ID}}) Then Return False
                    End If
                    Continue For
                End If
                Dim lID As Long = clsCustomerOrderLine.SaveColumns(Columns_PurchaseOrderLine(typLine), "PurchaseOrderLine", typLine.ID, New Dictionary(Of String, Object) From {{"PurchaseOrderID", typPurchaseOrder.ID}}, typConnection)
                If lID < 0 Then Return False
                typLine.ID = lID
                If Not clsPurchaseOrderBatchDetail.SavePurchaseOrderBatchDetails(typLine, typConnection) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The SQL that adds (sSign "+") or takes off (sSign "-") the quantity still to come of the
    ''' order's lines (stock units ordered less received) on the warehouse's on-order quantity
    ''' of each product ([WMS_ProdWH], column sColumn: OnOrderQty, or FcstOnOrderQty for a forecast).
    ''' </summary>
    Public Shared Function GetSQL_OnOrderQty(ByVal sSign As String, ByVal lPurchaseOrderID As Long, ByVal sColumn As String) As String
        Dim sSQL As String = " UPDATE [WMS_ProdWH] SET [" & sColumn & "] = [WMS_ProdWH].[" & sColumn & "] " & sSign & " [Lines].[SOHQty] " & vbNewLine
        sSQL &= " FROM [WMS_ProdWH] INNER JOIN ( SELECT [PurchaseOrderLine].[ProductID], [PurchaseOrder].[WarehouseID] " & vbNewLine
        sSQL &= "      , SUM(CASE WHEN [PurchaseOrderLine].[SOHQtyOrdered] > [PurchaseOrderLine].[SOHQtyReceived] THEN [PurchaseOrderLine].[SOHQtyOrdered] - [PurchaseOrderLine].[SOHQtyReceived] ELSE 0 END) AS [SOHQty] " & vbNewLine
        sSQL &= "      FROM [PurchaseOrderLine] INNER JOIN [PurchaseOrder] ON [PurchaseOrder].[ID] = [PurchaseOrderLine].[PurchaseOrderID] " & vbNewLine
        sSQL &= "      WHERE [PurchaseOrderLine].[PurchaseOrderID] = " & lPurchaseOrderID & " AND [PurchaseOrderLine].[ProductID] > 0 " & vbNewLine
        sSQL &= "      GROUP BY [PurchaseOrderLine].[ProductID], [PurchaseOrder].[WarehouseID] ) AS [Lines] " & vbNewLine
        sSQL &= "   ON [Lines].[ProductID] = [WMS_ProdWH].[ProductID] AND [Lines].[WarehouseID] = [WMS_ProdWH].[WarehouseID] " & vbNewLine
        Return sSQL
    End Function

    ''' <summary>
    ''' The SQL that takes the order's lines off the warehouse's on-order quantities, as they stood
    ''' under status lStatusID and order type lOrderTypeID: a forecast's come off FcstOnOrderQty,
    ''' a received, cancelled or sundry order has none on order. "" when there is nothing to take
    ''' off or bOnOrderQty is False; a LogCriticalError call on an error.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPurchaseOrderLines(ByVal lPurchaseOrderID As Long, ByVal lStatusID As Long, ByVal lOrderTypeID As Long, ByVal typConnection As IConnectionVars,
                                                             Optional ByVal bOnOrderQty As Boolean = True) As String
        Try
            If Not bOnOrderQty Then Return ""
            If lOrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.SundryOrder) Then Return ""
            If lStatusID = CLng(Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Receipted, typConnection))) OrElse
               lStatusID = CLng(Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Cancelled, typConnection))) Then Return ""
            Dim bIsForecast As Boolean = (lStatusID = CLng(Val(clsPurchaseOrderStatusVar.GetValue(ePurchaseOrderStatus.Forecast, typConnection))))
            Return GetSQL_OnOrderQty("-", lPurchaseOrderID, If(bIsForecast, "FcstOnOrderQty", "OnOrderQty"))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try
    End Function

    ' The goods cost (local extended cost, with its share of the order's local extra charges when
    ' bIncludingFreight) and the stock quantity received of each inventory product of the order's
    ' received lines; promotion lines are left out, as the cost update does.
    Private Shared Sub GetReceivedCosts(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bIncludingFreight As Boolean,
                                        ByVal dicGoods As Dictionary(Of Long, Decimal), ByVal dicQty As Dictionary(Of Long, Decimal), ByVal dicSOH As Dictionary(Of Long, Decimal))
        If typPurchaseOrder.PurchaseOrderLines Is Nothing Then Exit Sub
        For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
            If typLine.ProductID <= 0 OrElse typLine.QtyReceived = 0 OrElse typLine.PromotionPriceID <> 0 OrElse typLine._NonInventory <> 0 Then Continue For
            Dim decGoods As Decimal = CDec(typLine.LocalExtendedCost)
            If bIncludingFreight AndAlso typPurchaseOrder.LocalSubTotal <> 0 Then
                ' The line's share of the order's extra charges follows its share of the goods cost.
                decGoods += CDec(typLine.LocalExtendedCost / typPurchaseOrder.LocalSubTotal * typPurchaseOrder.LocalTotalExtraCharges)
            End If
            If Not dicGoods.ContainsKey(typLine.ProductID) Then
                dicGoods.Add(typLine.ProductID, 0) : dicQty.Add(typLine.ProductID, 0) : dicSOH.Add(typLine.ProductID, 0)
            End If
            dicGoods(typLine.ProductID) += decGoods
            dicQty(typLine.ProductID) += CDec(typLine.SOHQtyReceived)
            dicSOH(typLine.ProductID) = Math.Max(dicSOH(typLine.ProductID), CDec(typLine.CurrentStockOnHand))
        Next
    End Sub

    ' The number of decimals of a cost (COST_PRECISION_RESULT; 6 when unset or above 6).
    Private Shared Function CostPrecision(ByVal typConnection As IConnectionVars) As Integer
        Dim iPrecision As Integer = CInt(clsClientPreferences.GetClientPrefDefaultID("COST_PRECISION_RESULT", typConnection))
        If iPrecision <= 0 OrElse iPrecision > 6 Then iPrecision = 6
        Return iPrecision
    End Function

    ' The product's stock on hand over all its warehouses now.
    Private Shared Function GetStockOnHand(ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As Decimal
        Dim dtsSOH As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT ISNULL(SUM([SOHQty]), 0) AS [SOHQty] FROM [WMS_ProdWH] WHERE [ProductID] = @ProductID", "Table", New Hashtable From {{"@ProductID", lProductID}})
        If typConnection.dbcConnector.DatasetIsEmpty(dtsSOH) <> TrueFalseErrorType._False Then Return 0
        Return CDec(Val(dtsSOH.Tables(0).Rows(0)("SOHQty").ToString))
    End Function

    ' Saves decCost as the product's cost from dteEffective on, for this order ([ProductCost]), with
    ' the other cost parts of the cost then in force; then revalues its stock from decOldCost.
    Private Shared Function SaveCost(ByVal lProductID As Long, ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal dteEffective As Date, ByVal decOldCost As Decimal,
                                     ByVal decCost As Decimal, ByVal bProvisional As Boolean, ByVal bReverse As Boolean, ByVal bFromGSTFix As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Dim typProductCost As cls_ProductCost = clsProductCost.GetProductCost(dteEffective, lProductID, typConnection.chlHandler, typConnection.prmParameters)
        typProductCost.ProductID = lProductID
        typProductCost.CostPrice = decCost
        typProductCost.EffectiveDate = dteEffective.Date
        typProductCost.ProvisionalFlag = If(bProvisional, YesNoType.Yes, YesNoType.No)
        typProductCost.ReferenceTypeID = clsParamVar.GetID(typConnection, "PRODUCT_COST_TYPE", eProductCostType.PurchaseOrder)
        typProductCost.ReferenceID = typPurchaseOrder.ID
        typProductCost.UserID = typConnection.chlHandler.UserID
        If Not typConnection.dbcConnector.ExecTransaction(clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)) Then Return False
        Return SaveStockRevaluations(lProductID, typPurchaseOrder, decOldCost, decCost, bReverse, bFromGSTFix, typConnection)
    End Function

    ''' <summary>
    ''' Weighted average costing of the order's received products ([ProductCost], in the caller's
    ''' open transaction). With bReverse (the receipt is being cancelled, before its stock comes
    ''' out) the receipt is taken out of today's average: (cost x stock on hand - goods cost) /
    ''' (stock on hand - quantity received), from today. Otherwise the receipt's average is worked
    ''' out again from the cost before its receipt date, the stock on hand the lines recorded
    ''' (CurrentStockOnHand) and the goods cost: (cost x stock + goods cost) / (stock + quantity
    ''' received), from the receipt date; bRecalculate keeps the cost final, else it stays
    ''' provisional until the cost update (bFromGSTFix is handed on to the revaluation). A product
    ''' whose stock would come to nothing keeps its cost. Each change revalues the stock
    ''' (SaveStockRevaluations). False on a failure.
    ''' </summary>
    Public Shared Function UpdateAverageCost(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bReverse As Boolean, ByVal bIncludingFreight As Boolean, ByVal typConnection As IConnectionVars,
                                             Optional ByVal bFromGSTFix As Boolean = False, Optional ByVal bRecalculate As Boolean = False) As Boolean
        Try
            Dim dicGoods As New Dictionary(Of Long, Decimal), dicQty As New Dictionary(Of Long, Decimal), dicSOH As New Dictionary(Of Long, Decimal)
            GetReceivedCosts(typPurchaseOrder, bIncludingFreight, dicGoods, dicQty, dicSOH)
            Dim iPrecision As Integer = CostPrecision(typConnection)
            For Each lProductID As Long In dicGoods.Keys
                Dim decOldCost, decSOH, decNewCost As Decimal
                Dim dteEffective As Date
                If bReverse Then
                    dteEffective = Today
                    decOldCost = CDec(clsProductCost.GetProductCost(dteEffective, lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
                    decSOH = GetStockOnHand(lProductID, typConnection)
                    If decSOH - dicQty(lProductID) <= 0 Then Continue For
                    decNewCost = gcmlFunction.RoundNumber((decOldCost * decSOH - dicGoods(lProductID)) / (decSOH - dicQty(lProductID)), iPrecision)
                Else
                    dteEffective = typPurchaseOrder.ReceiptDate
                    decOldCost = CDec(clsProductCost.GetProductCost(dteEffective.AddDays(-1), lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
                    decSOH = dicSOH(lProductID)
                    If decSOH + dicQty(lProductID) <= 0 Then Continue For
                    decNewCost = gcmlFunction.RoundNumber((decOldCost * decSOH + dicGoods(lProductID)) / (decSOH + dicQty(lProductID)), iPrecision)
                End If
                If Not SaveCost(lProductID, typPurchaseOrder, dteEffective, decOldCost, decNewCost, Not bReverse AndAlso Not bRecalculate, bReverse, bFromGSTFix, typConnection) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Last cost costing of the order's received products ([ProductCost], in the caller's open
    ''' transaction): the receipt's landed unit cost (goods cost / stock quantity received) from its
    ''' receipt date, provisional until the cost update; with bReverse (the receipt is being
    ''' cancelled) the cost before its receipt date comes back from today. Each change revalues the
    ''' stock. False on a failure.
    ''' </summary>
    Public Shared Function UpdateLastCost(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal bReverse As Boolean, ByVal bIncludingFreight As Boolean, ByVal typConnection As IConnectionVars,
                                          Optional ByVal bFromGSTFix As Boolean = False) As Boolean
        Try
            Dim dicGoods As New Dictionary(Of Long, Decimal), dicQty As New Dictionary(Of Long, Decimal), dicSOH As New Dictionary(Of Long, Decimal)
            GetReceivedCosts(typPurchaseOrder, bIncludingFreight, dicGoods, dicQty, dicSOH)
            Dim iPrecision As Integer = CostPrecision(typConnection)
            For Each lProductID As Long In dicGoods.Keys
                If dicQty(lProductID) = 0 Then Continue For
                Dim decReceiptCost As Decimal = gcmlFunction.RoundNumber(dicGoods(lProductID) / dicQty(lProductID), iPrecision)
                Dim decEarlierCost As Decimal = CDec(clsProductCost.GetProductCost(typPurchaseOrder.ReceiptDate.AddDays(-1), lProductID, typConnection.chlHandler, typConnection.prmParameters).CostPrice)
                Dim bOK As Boolean
                If bReverse Then
                    bOK = SaveCost(lProductID, typPurchaseOrder, Today, decReceiptCost, decEarlierCost, False, True, bFromGSTFix, typConnection)
                Else
                    bOK = SaveCost(lProductID, typPurchaseOrder, typPurchaseOrder.ReceiptDate, decEarlierCost, decReceiptCost, True, False, bFromGSTFix, typConnection)
                End If
                If Not bOK Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Records the revaluation of the product's stock from decOldCost to decNewCost for this order
    ''' ([WMS_StockRevaluation], a row for each warehouse holding it), in the caller's open
    ''' transaction; nothing when the cost did not change. bReverse and bFromGSTFix say which
    ''' costing made the change; the revaluation is the same for both. False on a failure.
    ''' </summary>
    Public Shared Function SaveStockRevaluations(ByVal lProductID As Long, ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal decOldCost As Decimal, ByVal decNewCost As Decimal,
                                                 ByVal bReverse As Boolean, ByVal bFromGSTFix As Boolean, ByVal typConnection As IConnectionVars) As Boolean
        Try
            If decOldCost = decNewCost Then Return True
            Dim typRevaluation As New cls_WMS_StockRevaluation With {.ProductID = lProductID, .PrevCostPrice = decOldCost, .NewCostPrice = decNewCost,
                                                                    .UpdatedBy = typConnection.chlHandler.UserID, .UpdatedDate = Now, .PurchaseOrderID = typPurchaseOrder.ID}
            Return clsWMS_StockRevaluation.InsertStockRevaluationForAllWarehouses(typRevaluation, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The SQL that carries the product's new landed unit cost on the order's lines
    ''' (LocalLandedUnitCost) to the sales order the purchase order was raised for
    ''' (PurchaseOrder.SalesOrderID): that order's lines of the product take it as their UnitCost,
    ''' unless their cost was entered by hand (ManualCost). "" when the order has no sales order.
    ''' </summary>
    Public Shared Function GetSQL_UpdateRelatedTablesAfterCostChange(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal lProductID As Long, ByVal typConnection As IConnectionVars) As String
        Try
            If typPurchaseOrder.SalesOrderID <= 0 Then Return ""
            Dim sSQL As String = " UPDATE [SalesOrderLine] SET [UnitCost] = [POL].[LocalLandedUnitCost] " & vbNewLine
            sSQL &= " FROM [SalesOrderLine] INNER JOIN ( SELECT MAX([LocalLandedUnitCost]) AS [LocalLandedUnitCost] FROM [PurchaseOrderLine] " & vbNewLine
            sSQL &= "      WHERE [PurchaseOrderID] = " & typPurchaseOrder.ID & " AND [ProductID] = " & lProductID & " ) AS [POL] ON 1 = 1 " & vbNewLine
            sSQL &= " WHERE [SalesOrderLine].[SalesOrderID] = " & typPurchaseOrder.SalesOrderID & " AND [SalesOrderLine].[ProductID] = " & lProductID & vbNewLine
            sSQL &= " AND ISNULL([SalesOrderLine].[ManualCost], 0) = 0 " & vbNewLine
            Return sSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try
    End Function

    ''' <summary>
    ''' For a stock transfer order (raised against the sending warehouse's sales order,
    ''' PurchaseOrder.SalesOrderID): the stock the transfer sent but the receiving warehouse did not
    ''' receive (each line's stock quantity ordered less received) goes back into the sending
    ''' warehouse, into the bin of its product warehouse, as a stock adjustment; with bReverse (the
    ''' receipt is being cancelled) that adjustment is taken back out. Stock levels follow, negative
    ''' only with bAllowNegative. In the caller's open transaction. False on a failure; True when
    ''' nothing differs.
    ''' </summary>
    Public Shared Function CreateStockTransferAdjustTransactions(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typConnection As IConnectionVars,
                                                                 ByVal bAllowNegative As Boolean, ByVal bReverse As Boolean) As Boolean
        Try
            If typPurchaseOrder.SalesOrderID <= 0 OrElse typPurchaseOrder.PurchaseOrderLines Is Nothing Then Return True
            Dim dtsSalesOrder As DataSet = typConnection.dbcConnector.GetDataSet(" SELECT [WarehouseID] FROM [SalesOrder] WHERE [ID] = @ID", "Table", New Hashtable From {{"@ID", typPurchaseOrder.SalesOrderID}})
            If typConnection.dbcConnector.DatasetIsEmpty(dtsSalesOrder) <> TrueFalseErrorType._False Then Return True
            Dim lSendingWarehouseID As Long = CLng(Val(dtsSalesOrder.Tables(0).Rows(0)("WarehouseID").ToString))
            Dim lstTransactions As New List(Of cls_WMS_StockTransaction)
            For Each typLine As cls_PurchaseOrderLine In typPurchaseOrder.PurchaseOrderLines
                Dim dDifference As Double = typLine.SOHQtyOrdered - typLine.SOHQtyReceived
                If typLine.ProductID <= 0 OrElse typLine._NonInventory <> 0 OrElse dDifference = 0 Then Continue For
                If bReverse Then dDifference = -dDifference
                Dim typProdWH As cls_WMS_ProdWH = clsProductWarehouse.GetWMS_ProdWH(typConnection, " WHERE PrincipalID = -1 AND WarehouseID = @WarehouseID AND ProductID = @ProductID", False, New Hashtable From {{"@WarehouseID", lSendingWarehouseID}, {"@ProductID", typLine.ProductID}})
                lstTransactions.Add(New cls_WMS_StockTransaction With {
                    .PrincipalID = typPurchaseOrder.PrincipalID, .ProductID = typLine.ProductID, .WarehouseID = lSendingWarehouseID, .BinLocationID = typProdWH.BinLocationID,
                    .Qty = CDec(dDifference), .TransactionQty = If(typLine._UOMConvQty = 0, dDifference, dDifference / typLine._UOMConvQty), .UOMID = typLine.ProductUOMID,
                    .TransactionDate = Now, .DocumentDate = typPurchaseOrder.ReceiptDate, .TransactionType = StockTransType.STOCKADJUST,
                    .ReferenceID = typPurchaseOrder.ID, .ReferenceDetailLineID = typLine.ID, .UserID = typConnection.chlHandler.UserID})
            Next
            If lstTransactions.Count = 0 Then Return True
            If Not clsStockTransaction.InsertStockTransactions(lstTransactions, typConnection) Then Return False
            Return clsProductWarehouseBatchBin.UpdateStockLevels(lstTransactions, typConnection, bAllowNegative, False, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills the cls_PurchaseOrderLine from the row, column by column: each column the row holds and that is not
    ''' empty fills the member of its name, or the member of its name with a leading underscore
    ''' (a looked-up column); the other members keep their values.
    ''' </summary>
    Private Shared Sub Fill_PurchaseOrderLine(ByVal typLine As cls_PurchaseOrderLine, ByVal row As DataRow)
        With typLine
            If clsCustomerOrderLine.HasValue(row, "ID") Then .ID = CLng(row("ID"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseOrderID") Then .PurchaseOrderID = CLng(row("PurchaseOrderID"))
            If clsCustomerOrderLine.HasValue(row, "ProductID") Then .ProductID = CLng(row("ProductID"))
            If clsCustomerOrderLine.HasValue(row, "QtyOrdered") Then .QtyOrdered = CDbl(row("QtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "ProductUOMID") Then .ProductUOMID = CLng(row("ProductUOMID"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyOrdered") Then .SOHQtyOrdered = CDbl(row("SOHQtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "QtyConfirmed") Then .QtyConfirmed = CDbl(row("QtyConfirmed"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyConfirmed") Then .SOHQtyConfirmed = CDbl(row("SOHQtyConfirmed"))
            If clsCustomerOrderLine.HasValue(row, "QtyReceived") Then .QtyReceived = CDbl(row("QtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "SOHQtyReceived") Then .SOHQtyReceived = CDbl(row("SOHQtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "Notes") Then .Notes = row("Notes").ToString
            If clsCustomerOrderLine.HasValue(row, "OriginalDate") Then .OriginalDate = CDate(row("OriginalDate"))
            If clsCustomerOrderLine.HasValue(row, "ShippingDate") Then .ShippingDate = CDate(row("ShippingDate"))
            If clsCustomerOrderLine.HasValue(row, "LineStatusID") Then .LineStatusID = CLng(row("LineStatusID"))
            If clsCustomerOrderLine.HasValue(row, "ETADate") Then .ETADate = CDate(row("ETADate"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseCategoryID") Then .PurchaseCategoryID = CLng(row("PurchaseCategoryID"))
            If clsCustomerOrderLine.HasValue(row, "CustomerOrderID") Then .CustomerOrderID = CLng(row("CustomerOrderID"))
            If clsCustomerOrderLine.HasValue(row, "ManufactJobID") Then .ManufactJobID = CLng(row("ManufactJobID"))
            If clsCustomerOrderLine.HasValue(row, "UnitCost") Then .UnitCost = CDbl(row("UnitCost"))
            If clsCustomerOrderLine.HasValue(row, "OrigUnitCost") Then .OrigUnitCost = CDbl(row("OrigUnitCost"))
            If clsCustomerOrderLine.HasValue(row, "OrigPurchaseOrderLineID") Then .OrigPurchaseOrderLineID = CLng(row("OrigPurchaseOrderLineID"))
            If clsCustomerOrderLine.HasValue(row, "LineExtendedCost") Then .LineExtendedCost = CDbl(row("LineExtendedCost"))
            If clsCustomerOrderLine.HasValue(row, "Tax") Then .Tax = CDbl(row("Tax"))
            If clsCustomerOrderLine.HasValue(row, "LineTotal") Then .LineTotal = CDbl(row("LineTotal"))
            If clsCustomerOrderLine.HasValue(row, "TaxID") Then .TaxID = CLng(row("TaxID"))
            If clsCustomerOrderLine.HasValue(row, "JobExtMovementID") Then .JobExtMovementID = CLng(row("JobExtMovementID"))
            If clsCustomerOrderLine.HasValue(row, "LocalUnitCost") Then .LocalUnitCost = CDbl(row("LocalUnitCost"))
            If clsCustomerOrderLine.HasValue(row, "LocalExtendedCost") Then .LocalExtendedCost = CDbl(row("LocalExtendedCost"))
            If clsCustomerOrderLine.HasValue(row, "QtyBackOrder") Then .QtyBackOrder = CDbl(row("QtyBackOrder"))
            If clsCustomerOrderLine.HasValue(row, "ExciseID") Then .ExciseID = CLng(row("ExciseID"))
            If clsCustomerOrderLine.HasValue(row, "ExciseUnit") Then .ExciseUnit = CDbl(row("ExciseUnit"))
            If clsCustomerOrderLine.HasValue(row, "ExciseRate") Then .ExciseRate = CDbl(row("ExciseRate"))
            If clsCustomerOrderLine.HasValue(row, "ManualPrice") Then .ManualPrice = CType(CInt(Val(row("ManualPrice").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "BatchCardID") Then .BatchCardID = CLng(row("BatchCardID"))
            If clsCustomerOrderLine.HasValue(row, "PromotionPriceID") Then .PromotionPriceID = CLng(row("PromotionPriceID"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseRequestLineID") Then .PurchaseRequestLineID = CLng(row("PurchaseRequestLineID"))
            If clsCustomerOrderLine.HasValue(row, "PromoDiscValue") Then .PromoDiscValue = CDbl(row("PromoDiscValue"))
            If clsCustomerOrderLine.HasValue(row, "CurrentStockOnHand") Then .CurrentStockOnHand = CDbl(row("CurrentStockOnHand"))
            If clsCustomerOrderLine.HasValue(row, "ServiceJobID") Then .ServiceJobID = CLng(row("ServiceJobID"))
            If clsCustomerOrderLine.HasValue(row, "LocalLandedUnitCost") Then .LocalLandedUnitCost = CDec(row("LocalLandedUnitCost"))
            If clsCustomerOrderLine.HasValue(row, "SalesOrderID") Then .SalesOrderID = CLng(row("SalesOrderID"))
            If clsCustomerOrderLine.HasValue(row, "PackageTypeID") Then .PackageTypeID = CLng(row("PackageTypeID"))
            If clsCustomerOrderLine.HasValue(row, "ImportDutyPct") Then .ImportDutyPct = CDbl(row("ImportDutyPct"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseFreightPct") Then .PurchaseFreightPct = CDbl(row("PurchaseFreightPct"))
            If clsCustomerOrderLine.HasValue(row, "ImportDutyAmtLocal") Then .ImportDutyAmtLocal = CDbl(row("ImportDutyAmtLocal"))
            If clsCustomerOrderLine.HasValue(row, "PurchaseFreightAmtLocal") Then .PurchaseFreightAmtLocal = CDbl(row("PurchaseFreightAmtLocal"))
            If clsCustomerOrderLine.HasValue(row, "LineNumber") Then .LineNumber = row("LineNumber").ToString
            If clsCustomerOrderLine.HasValue(row, "SpecialPriceFlag") Then .SpecialPriceFlag = CType(CInt(Val(row("SpecialPriceFlag").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "DiscountAmount") Then .DiscountAmount = CDbl(row("DiscountAmount"))
            If clsCustomerOrderLine.HasValue(row, "DiscountPerc") Then .DiscountPerc = CDbl(row("DiscountPerc"))
            If clsCustomerOrderLine.HasValue(row, "DiscountedUnitCost") Then .DiscountedUnitCost = CDbl(row("DiscountedUnitCost"))
            If clsCustomerOrderLine.HasValue(row, "ProductDesc") Then .ProductDesc = row("ProductDesc").ToString
            If clsCustomerOrderLine.HasValue(row, "WarehouseStockOnHand") Then .WarehouseStockOnHand = CDec(row("WarehouseStockOnHand"))
            If clsCustomerOrderLine.HasValue(row, "ProductCode") Then ._ProductCode = row("ProductCode").ToString
            If clsCustomerOrderLine.HasValue(row, "ProductDescription") Then ._ProductDescription = row("ProductDescription").ToString
            If clsCustomerOrderLine.HasValue(row, "TraceabilityID") Then ._TraceabilityID = CLng(row("TraceabilityID"))
            If clsCustomerOrderLine.HasValue(row, "ProductGroupID") Then ._ProductGroupID = CLng(row("ProductGroupID"))
            If clsCustomerOrderLine.HasValue(row, "TaxPercentage") Then ._TaxPercentage = CDbl(row("TaxPercentage"))
            If clsCustomerOrderLine.HasValue(row, "NonInventory") Then ._NonInventory = CInt(row("NonInventory"))
            If clsCustomerOrderLine.HasValue(row, "UOMID") Then ._UOMID = CLng(row("UOMID"))
            If clsCustomerOrderLine.HasValue(row, "UOMConvQty") Then ._UOMConvQty = CDec(row("UOMConvQty"))
            If clsCustomerOrderLine.HasValue(row, "BuyExchangeRate") Then ._BuyExchangeRate = CDec(row("BuyExchangeRate"))
            If clsCustomerOrderLine.HasValue(row, "MinQtyOrdered") Then ._MinQtyOrdered = CDbl(row("MinQtyOrdered"))
            If clsCustomerOrderLine.HasValue(row, "OrderMultiple") Then ._OrderMultiple = CDbl(row("OrderMultiple"))
            If clsCustomerOrderLine.HasValue(row, "LeadtTime") Then ._LeadtTime = CDbl(row("LeadtTime"))
            If clsCustomerOrderLine.HasValue(row, "RequiredQty") Then ._RequiredQty = CDec(row("RequiredQty"))
            If clsCustomerOrderLine.HasValue(row, "IsDeleted") Then ._IsDeleted = CBool(row("IsDeleted"))
            If clsCustomerOrderLine.HasValue(row, "BinLocationID") Then ._BinLocationID = CLng(row("BinLocationID"))
            If clsCustomerOrderLine.HasValue(row, "COARequired") Then ._COARequired = CType(CInt(Val(row("COARequired").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "MandQARelease") Then ._MandQARelease = CType(CInt(Val(row("MandQARelease").ToString)), YesNoType)
            If clsCustomerOrderLine.HasValue(row, "IsLabTestPurchaseOrder") Then ._IsLabTestPurchaseOrder = CBool(row("IsLabTestPurchaseOrder"))
            If clsCustomerOrderLine.HasValue(row, "bIsCompleted") Then ._bIsCompleted = CBool(row("bIsCompleted"))
            If clsCustomerOrderLine.HasValue(row, "TaxPct") Then ._TaxPct = CDec(row("TaxPct"))
            If clsCustomerOrderLine.HasValue(row, "OrderTypeID") Then ._OrderTypeID = CLng(row("OrderTypeID"))
            If clsCustomerOrderLine.HasValue(row, "OrigQtyReceived") Then ._OrigQtyReceived = CDec(row("OrigQtyReceived"))
            If clsCustomerOrderLine.HasValue(row, "ProductUOMCode") Then ._ProductUOMCode = row("ProductUOMCode").ToString
            If clsCustomerOrderLine.HasValue(row, "GUID") Then .GUID = If(TypeOf row("GUID") Is Guid, DirectCast(row("GUID"), Guid), New Guid(row("GUID").ToString))
            If clsCustomerOrderLine.HasValue(row, "VersionNo") Then .VersionNo = CLng(row("VersionNo"))
        End With
    End Sub

    ''' <summary>
    ''' The columns the cls_PurchaseOrderLine is saved to, column by column: each stored member (not ID, not the
    ''' looked-up ones with a leading underscore) under its own name.
    ''' </summary>
    Private Shared Function Columns_PurchaseOrderLine(ByVal typLine As cls_PurchaseOrderLine) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
            {"PurchaseOrderID", typLine.PurchaseOrderID},
            {"ProductID", typLine.ProductID},
            {"QtyOrdered", typLine.QtyOrdered},
            {"ProductUOMID", typLine.ProductUOMID},
            {"SOHQtyOrdered", typLine.SOHQtyOrdered},
            {"QtyConfirmed", typLine.QtyConfirmed},
            {"SOHQtyConfirmed", typLine.SOHQtyConfirmed},
            {"QtyReceived", typLine.QtyReceived},
            {"SOHQtyReceived", typLine.SOHQtyReceived},
            {"Notes", typLine.Notes},
            {"OriginalDate", typLine.OriginalDate},
            {"ShippingDate", typLine.ShippingDate},
            {"LineStatusID", typLine.LineStatusID},
            {"ETADate", typLine.ETADate},
            {"PurchaseCategoryID", typLine.PurchaseCategoryID},
            {"CustomerOrderID", typLine.CustomerOrderID},
            {"ManufactJobID", typLine.ManufactJobID},
            {"UnitCost", typLine.UnitCost},
            {"OrigUnitCost", typLine.OrigUnitCost},
            {"OrigPurchaseOrderLineID", typLine.OrigPurchaseOrderLineID},
            {"LineExtendedCost", typLine.LineExtendedCost},
            {"Tax", typLine.Tax},
            {"LineTotal", typLine.LineTotal},
            {"TaxID", typLine.TaxID},
            {"JobExtMovementID", typLine.JobExtMovementID},
            {"LocalUnitCost", typLine.LocalUnitCost},
            {"LocalExtendedCost", typLine.LocalExtendedCost},
            {"QtyBackOrder", typLine.QtyBackOrder},
            {"ExciseID", typLine.ExciseID},
            {"ExciseUnit", typLine.ExciseUnit},
            {"ExciseRate", typLine.ExciseRate},
            {"ManualPrice", CInt(typLine.ManualPrice)},
            {"BatchCardID", typLine.BatchCardID},
            {"PromotionPriceID", typLine.PromotionPriceID},
            {"PurchaseRequestLineID", typLine.PurchaseRequestLineID},
            {"PromoDiscValue", typLine.PromoDiscValue},
            {"CurrentStockOnHand", typLine.CurrentStockOnHand},
            {"ServiceJobID", typLine.ServiceJobID},
            {"LocalLandedUnitCost", typLine.LocalLandedUnitCost},
            {"SalesOrderID", typLine.SalesOrderID},
            {"PackageTypeID", typLine.PackageTypeID},
            {"ImportDutyPct", typLine.ImportDutyPct},
            {"PurchaseFreightPct", typLine.PurchaseFreightPct},
            {"ImportDutyAmtLocal", typLine.ImportDutyAmtLocal},
            {"PurchaseFreightAmtLocal", typLine.PurchaseFreightAmtLocal},
            {"LineNumber", typLine.LineNumber},
            {"SpecialPriceFlag", CInt(typLine.SpecialPriceFlag)},
            {"DiscountAmount", typLine.DiscountAmount},
            {"DiscountPerc", typLine.DiscountPerc},
            {"DiscountedUnitCost", typLine.DiscountedUnitCost},
            {"ProductDesc", typLine.ProductDesc},
            {"WarehouseStockOnHand", typLine.WarehouseStockOnHand}}
    End Function

End Class
