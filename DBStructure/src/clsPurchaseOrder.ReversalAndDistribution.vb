' Reverses a purchase order's stock receipt and supplies related queries.
' CreateCancellingTransactions rebuilds the order's lines and batches from the database, re-runs
' the configured cost update, then writes negated stock transactions and stock-level changes.
' WouldReversalMakeStockNegative lets a caller check beforehand which products would be affected.
' The two GetDistributionDetail overloads total line and extra-charge amounts per GL account for
' posting. The three shared fields cache a parameter ID and two default-value sets for the life of
' the process, and every method here reads or fills them on first use.
Imports System.Web
Imports System.Text
Imports System.Reflection
Imports DBConnector
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports System.Text.RegularExpressions
Imports LANTAVIA.Entities

Partial Public Class clsPurchaseOrder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Sundry order type ID, looked up from the PURCHASE_ORDER_TYPE parameters the first time
    ''' CreateCancellingTransactions runs while it is still zero, then reused by every later call in
    ''' the process.
    ''' </summary>
    Private Shared _lSundryTypeID As Long
    ''' <summary>
    ''' INVENTORY_PRICING defaults, created on first use with whatever connection is passed at that
    ''' moment and shared by all later calls.
    ''' </summary>
    Private Shared _typINVDefaults As clsDefaultValueVar
    ''' <summary>
    ''' PURCHASE_ORDER defaults, created lazily by whichever GetDistributionDetail overload runs
    ''' first; only IMPORT_DISCOUNT is read from it here.
    ''' </summary>
    Private Shared _typPODefaults As clsDefaultValueVar

    ''' <summary>
    ''' Undoes a receipt by writing one negative stock transaction per received batch. The order is
    ''' fixed: load lines, attach their batches, re-run the cost update, insert the transactions,
    ''' update stock levels, then add stock-transfer adjustments. Each step runs only if the
    ''' previous one succeeded. Sundry orders return True with nothing written. Failures go through
    ''' the error handler and return False.
    ''' </summary>
    Private Shared Function CreateCancellingTransactions(ByVal typPurchaseOrder As cls_PurchaseOrder, _
                                                         ByVal typConnection As IConnectionVars, _
                                                         ByVal ePurchaseOrderType As ePurchaseOrderType) As Boolean

        Dim bSuccess As Boolean
        ' Stays False unless the overseas or local freight default is set to Yes.
        Dim bIncludingFreight As Boolean

        Try

            Dim lCount As Integer
            Dim lBatchCount As Integer
            Dim typPOLines As DataView
            Dim typBatchDetails As DataView
            Dim typCostUpdateMethod As eCostUpdateMethod
            Dim typStockTransaction As cls_WMS_StockTransaction
            Dim typTransactionList() As cls_WMS_StockTransaction

            ' Loaded on every call rather than cached; it is read here only for ALLOW_NEGATIVE.
            Dim typDefaultValues As New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")

            If _lSundryTypeID = 0 Then
                _lSundryTypeID = typConnection.prmParameters.GetParamID("PURCHASE_ORDER_TYPE", SearchParam_Types.ParamType, CStr(ePurchaseOrderType.SundryOrder), SearchParam_SortByTypes.None)
            End If

            'If it's a sundry GRN, don't carry out the cancelling transactions.
            If typPurchaseOrder.OrderTypeID = _lSundryTypeID Then
                Return True
            End If

            Dim bAllowNegative As Boolean

            ' Negative stock is allowed only when the numeric default equals the numeric Yes
            ' value; any other setting leaves it disallowed.
            If CLng(Val(typDefaultValues.GetValue("ALLOW_NEGATIVE", EnumReturnValue.Integer))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.NumField1) Then
                bAllowNegative = True
            Else
                bAllowNegative = False
            End If

            '*************************************************************************
            'If we use eCash and post an invoice, then we must always
            'allow the entry of negative stock to take place. 
            'So basically we are cancelling the nett affect on the stock by keeping
            'it the same by ignoring the re-instatement of the stock.

            'I have done this because if we post the invoice, the system says to post the eCash
            'payment into a suspense account so that when the goods are collected we can 
            'recognise the amount from the adjustment transaction accounts and 
            'the GRN stock, which in effect should be in the warehouse. But we are saying here
            'that when an eCash Payment is made that the stock HAS BEEN COLLECTED and it no
            'longer exists in the warehouse. It should therefore always go negative due to the 
            'imaginary nature of the purchase order.
            If ePurchaseOrderType = ePurchaseOrderType.eCash Then
                ' eCash orders override the ALLOW_NEGATIVE setting whatever it holds.
                bAllowNegative = True
            End If
            '*************************************************************************


            'We have to get all the PO Lines so we can create our cancelling transactions.
            ' Otherwise how are we going to know what to cancel!!
            typPOLines = clsPurchaseOrderLine.GetPurchaseOrderLines(typPurchaseOrder.ID, False, typConnection, "grdPurchaseOrderProduct")

            ' An order with no lines is treated as an error: the connector's last error is
            ' reported and nothing is written.
            If clsCommonFunctions.IsDataViewEmpty(typPOLines, typConnection) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            'How about the batches?
            typBatchDetails = clsPurchaseOrderBatchDetail.GetPurchaseOrderBatchDetails(typPurchaseOrder.ID, typConnection, "grdPurchaseOrderBatches")

            ' A missing batch view returns False without reporting anything; an empty batch table
            ' is accepted and simply yields no transactions.
            If typBatchDetails Is Nothing OrElse typBatchDetails.Table Is Nothing Then
                Return False
            End If

            ' Cached on first use, so later connections reuse the same inventory pricing defaults.
            If _typINVDefaults Is Nothing Then
                _typINVDefaults = New clsDefaultValueVar(typConnection, "INVENTORY_PRICING")
            End If

            ' Replaces any lines the caller had populated, so the cost update below works only
            ' from database rows and their batches.
            typPurchaseOrder.PurchaseOrderLines = New List(Of cls_PurchaseOrderLine)

            ' Each pass adds exactly one line, so lCount is also that line's index in the list;
            ' the With block depends on this.
            For lCount = 0 To typPOLines.Count - 1

                typPurchaseOrder.PurchaseOrderLines.Add(clsPurchaseOrderLine.Populate_PurchaseOrderLine(typPOLines, typConnection, lCount))

                With typPurchaseOrder.PurchaseOrderLines(lCount)

                    ' Narrows the batch view to this line's batches; the filter is cleared again
                    ' before the transaction loop.
                    typBatchDetails.RowFilter = "PurchaseOrderLineID = " & CStr(.ID)

                    For lBatchCount = 0 To typBatchDetails.Count - 1
                        .BatchDetailLines.Add(clsPurchaseOrderBatchDetail.Populate_PurchaseOrderBatchDetail(typBatchDetails, typConnection, lBatchCount))
                    Next

                End With

            Next

            ' Transfers skip the cost recalculation entirely.
            If ePurchaseOrderType <> ePurchaseOrderType.eTransfer Then

                ' Only the average-cost and last-cost-historic methods trigger a recalculation;
                ' any other method leaves product costs as they are.
                typCostUpdateMethod = clsCostUpdateMethodVar.GetEnumValue(CLng(Val(_typINVDefaults.GetValue("BUY_COST_UPDATE_METHOD", EnumReturnValue.Integer))), typConnection)

                If typCostUpdateMethod = eCostUpdateMethod.eAverageCost OrElse typCostUpdateMethod = eCostUpdateMethod.eLastCostHistoric Then

                    ' Whether freight is included depends on the order being overseas or local,
                    ' each with its own default.
                    If typPurchaseOrder.OverseasOrder Then
                        If CLng(Val(_typINVDefaults.GetValue("OVERSEAS_INC_FREIGHT", EnumReturnValue.Integer))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.NumField1) Then
                            bIncludingFreight = True
                        End If
                    Else
                        If CLng(Val(_typINVDefaults.GetValue("LOCAL_INC_FREIGHT", EnumReturnValue.Integer))) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.NumField1) Then
                            bIncludingFreight = True
                        End If
                    End If

                    If typCostUpdateMethod = eCostUpdateMethod.eAverageCost Then
                        ' Both update calls get the order with its freshly rebuilt lines and batch
                        ' details, so the cost update sees exactly what is being reversed.
                        bSuccess = clsPurchaseOrderLine.UpdateAverageCost(typPurchaseOrder, True, bIncludingFreight, typConnection, False, False)
                    ElseIf typCostUpdateMethod = eCostUpdateMethod.eLastCostHistoric Then
                        bSuccess = clsPurchaseOrderLine.UpdateLastCost(typPurchaseOrder, True, bIncludingFreight, typConnection, False)
                    End If

                    ' A failed cost update stops here, before any stock transaction is inserted.
                    If bSuccess = False Then
                        Return False
                    End If

                End If

            End If

            ' Clearing the filter lets the loop below visit every batch row of every line.
            typBatchDetails.RowFilter = ""

            ' Starts an empty array so that Length is 0 and each ReDim Preserve below grows it by
            ' one.
            ReDim typTransactionList(-1)

            For lCount = 0 To typBatchDetails.Count - 1

                Dim typBatchDetail As DataRowView = typBatchDetails(lCount)

                ' Filters the lines to the one this batch belongs to; the code then reads row 0,
                ' assuming that line exists in the view.
                typPOLines.RowFilter = "ID = " & typBatchDetail("PurchaseOrderLineID")

                'Ignore non-inventory products
                'Ignore 0 qtys.
                If (typPOLines(0)("NonInventory") = YesNoType.No) And (typPOLines(0)("QtyReceived") <> 0) Then

                    typStockTransaction = New cls_WMS_StockTransaction

                    typStockTransaction.PrincipalID = typPurchaseOrder.PrincipalID
                    typStockTransaction.ProductID = typPOLines(0)("ProductID")
                    typStockTransaction.WarehouseID = typPurchaseOrder.WarehouseID
                    typStockTransaction.BinLocationID = CLng(typBatchDetail("BinLocationID"))
                    typStockTransaction.Serial_Batch = typBatchDetail("SerialBatch").ToString
                    typStockTransaction.GradeID = CLng(typBatchDetail("GradeID"))

                    ' Null dates leave the transaction's own default in place instead of failing
                    ' the CDate conversion.
                    If IsDBNull(typBatchDetail("UseByDate")) = False Then

                        typStockTransaction.UseByDate = CDate(typBatchDetail("UseByDate"))

                    End If

                    If IsDBNull(typBatchDetail("MfgDate")) = False Then

                        typStockTransaction.MfgDate = CDate(typBatchDetail("MfgDate"))

                    End If

                    ' Qty uses stock-on-hand units and TransactionQty uses the line's unit of
                    ' measure, both negated. For example, a batch with SOHQtyReceived 24 and
                    ' QtyReceived 2 gives Qty -24 and TransactionQty -2.
                    typStockTransaction.Qty = typBatchDetail("SOHQtyReceived") * -1
                    ' The posting time is now, while the document date keeps the original receipt
                    ' date.
                    typStockTransaction.TransactionDate = Now
                    typStockTransaction.DocumentDate = typPurchaseOrder.ReceiptDate
                    typStockTransaction.TransactionType = StockTransType.PO
                    typStockTransaction.ReferenceID = typPurchaseOrder.ID
                    typStockTransaction.UserID = typConnection.chlHandler.UserID
                    typStockTransaction.UOMID = CLng(typPOLines(0)("ProductUOMID"))
                    typStockTransaction.TransactionQty = typBatchDetail("QtyReceived") * -1

                    ' Extends the array by one slot and fills that last slot with the new
                    ' transaction.
                    ReDim Preserve typTransactionList(typTransactionList.Length)

                    typTransactionList(typTransactionList.Length - 1) = typStockTransaction

                End If

            Next

            ' Stock levels are updated only if the insert succeeded. bAllowNegative decides
            ' whether the reversal may take stock below zero.
            If typTransactionList.Length > 0 Then

                bSuccess = clsStockTransaction.InsertStockTransactions(typTransactionList.ToList, typConnection)

                If bSuccess = True Then
                    bSuccess = clsProductWarehouseBatchBin.UpdateStockLevels(typTransactionList, typConnection, bAllowNegative, False, False)
                End If

            Else

                ' No products were received into inventory.
                bSuccess = True

            End If

            ' Stock-transfer orders also get adjustment transactions, but only when everything
            ' before succeeded.
            If bSuccess And typPurchaseOrder.OrderTypeID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_TYPE", ePurchaseOrderType.StockTransfer, ReturnTypes.NumField1, False) Then
                bSuccess = clsPurchaseOrderLine.CreateStockTransferAdjustTransactions(typPurchaseOrder, typConnection, False, True)
            End If

        Catch ex As Exception

            ' Any exception is reported and the method returns False.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bSuccess = False

        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Lists the codes of products whose warehouse stock is positive but below the quantity
    ''' received on a line. For example, stock on hand 5 against 8 received is listed, while stock
    ''' of 0 or less is not. Products with no warehouse stock row are not listed either, because of
    ''' the inner join. True only means the check ran; callers must inspect sAffectedProducts to
    ''' learn whether any product would go negative.
    ''' </summary>
    Public Shared Function WouldReversalMakeStockNegative(ByVal lPurchaseOrderID As Long, ByRef sAffectedProducts As String, ByVal typConnection As IConnectionVars) As Boolean

        Try

            'Set a few variables
            Dim strSQL As String = ""
            strSQL = "SELECT Product.Code from PurchaseOrder "
            strSQL &= " INNER JOIN PurchaseOrderLine ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            strSQL &= " INNER JOIN Product ON Product.ID = PurchaseOrderLine.ProductID "
            strSQL &= " INNER JOIN WMS_ProdWH ON WMS_ProdWH.ProductID = PurchaseOrderLine.ProductID "
            strSQL &= " AND WMS_ProdWH.WarehouseID = PurchaseOrder.WarehouseID "
            strSQL &= " AND WMS_ProdWH.PrincipalID = PurchaseOrder.PrincipalID "
            strSQL &= " WHERE PurchaseOrder.ID = " & CStr(lPurchaseOrderID)
            strSQL &= " AND WMS_ProdWH.SOHQty > 0 "
            strSQL &= " AND WMS_ProdWH.SOHQty < PurchaseOrderLine.SOHQtyReceived "

            Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim eReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typDataset)
            If eReturn = TrueFalseErrorType.ErrorExists Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            ElseIf eReturn = TrueFalseErrorType.FalseValue Then

                'Ok, this variable will return the affected
                For Each iRow As DataRow In typDataset.Tables(0).Rows
                    ' Appends to whatever the caller passed in, adding a newline before each code
                    ' only when the string already holds text.
                    If sAffectedProducts <> "" Then
                        sAffectedProducts &= vbNewLine
                    End If
                    ' Each code is tab-indented, giving one indented code per line for display.
                    sAffectedProducts &= vbTab & iRow.Item("Code").ToString
                Next
            End If

            ' Reached both when products were found and when none were.
            Return True

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached only after an exception.
        Return False

    End Function

    ''' <summary>
    ''' Sets PrintedFlag to the Yes value. Errors are reported but not returned, so the caller
    ''' cannot tell whether the update happened.
    ''' </summary>
    Public Shared Sub UpdatePrintedFlag(ByVal lPurchaseOrderID As Long, ByVal typConnection As IConnectionVars)
        'Sub to update the po with the printed flag
        Try

            'Set a few variables
            Dim strSQL As String = ""

            strSQL = "UPDATE PurchaseOrder SET PrintedFlag = " & YesNoType.Yes
            strSQL &= " WHERE ID = " & CStr(lPurchaseOrderID)

            If typConnection.dbcConnector.ExecSQL(strSQL) = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Totals one order's amounts per GL account and currency. Lines take their account from the
    ''' purchase category parameter's NumField1, and extra charges from the charge parameter's
    ''' NumField2. Returns the dataset, whose table may be empty, or Nothing on error.
    ''' </summary>
    Public Shared Function GetDistributionDetail(lPurchaseOrderID As Long, typConnection As IConnectionVars) As DataSet
        Try

            Dim sSQL As String = ""
            sSQL = " SELECT " & ControlChars.NewLine
            sSQL &= "   SUM(Tax) AS Tax " & ControlChars.NewLine
            sSQL &= " , SUM(PreDiscountTax) AS PreDiscountTax " & ControlChars.NewLine
            sSQL &= " , SUM(PreDiscountAmount) AS PreDiscountAmount " & ControlChars.NewLine
            sSQL &= " , SUM(LocalExtendedCost) AS LocalExtendedCost " & ControlChars.NewLine
            sSQL &= " , SUM(LineExtendedCost) AS LineExtendedCost " & ControlChars.NewLine
            sSQL &= " , SUM(DiscountAmount) AS DiscountAmount " & ControlChars.NewLine
            sSQL &= " , GLAccountID " & ControlChars.NewLine
            sSQL &= " , CurrencyID " & ControlChars.NewLine
            sSQL &= " FROM (" & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "       P_Category.NumField1 AS GLAccountID " & ControlChars.NewLine
            sSQL &= "     , POL.Tax " & ControlChars.NewLine

            ' The defaults are loaded before the quantity expression is chosen, because that
            ' choice depends on IMPORT_DISCOUNT.
            If _typPODefaults Is Nothing Then
                _typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            End If

            Dim sQty As String
            ' With IMPORT_DISCOUNT set, amounts are recomputed from quantity times unit cost.
            ' Otherwise the stored extended costs are used and the pre-discount and discount
            ' columns are zero.
            If _typPODefaults.GetValue_DefaultValue("IMPORT_DISCOUNT") = clsYesNoVar.Yes(typConnection) Then
                'Use the Qty if PO is already received or the qtyOrdered if not
                sQty = "CASE WHEN PO_Status.NumField1 = " & CInt(ePurchaseOrderStatus.Receipted) & " THEN POL.QtyReceived ELSE POL.QtyOrdered END"
                ' For example, qty 10, UnitCost 5 and tax rate 15 give 7.5; adding DiscountAmount
                ' 2 and subtracting Tax 6 gives PreDiscountTax 3.5.
                sSQL &= "     , " & sQty & " * (POL.UnitCost * P_Tax.NumField1 / 100) + POL.DiscountAmount - POL.Tax AS PreDiscountTax"
                sSQL &= vbCrLf
                sSQL &= "     , POL.LineTotal AS PreDiscountAmount"
                sSQL &= vbCrLf
                sSQL &= "     , " & sQty & " * POL.LocalUnitCost AS LocalExtendedCost"
                sSQL &= vbCrLf
                sSQL &= "     , " & sQty & " * POL.UnitCost AS LineExtendedCost"
                sSQL &= vbCrLf
                sSQL &= "     , POL.DiscountAmount"
                sSQL &= vbCrLf
            Else
                sSQL &= "     , 0 AS PreDiscountTax " & ControlChars.NewLine
                sSQL &= "     , 0 AS PreDiscountAmount " & ControlChars.NewLine
                sSQL &= "     , POL.LocalExtendedCost " & ControlChars.NewLine
                sSQL &= "     , POL.LineExtendedCost" & ControlChars.NewLine
                sSQL &= "     , 0 AS DiscountAmount" & ControlChars.NewLine
            End If

            ' Currency comes from the order header, so every row of one order carries the same
            ' currency.
            sSQL &= "     , PO.CurrencyID " & ControlChars.NewLine
            sSQL &= "   FROM PurchaseOrderLine POL " & ControlChars.NewLine
            sSQL &= "   LEFT JOIN PurchaseOrder PO ON PO.ID = POL.PurchaseOrderID " & ControlChars.NewLine
            sSQL &= "   LEFT JOIN Param AS P_Category ON P_Category.ID = POL.PurchaseCategoryID" & ControlChars.NewLine
            sSQL &= "   LEFT JOIN Param PO_Status ON PO.StatusID = PO_Status.ID " & ControlChars.NewLine
            sSQL &= "   LEFT JOIN Param P_Tax ON POL.TaxID = P_Tax.ID" & ControlChars.NewLine
            sSQL &= "   WHERE POL.PurchaseOrderID = " & lPurchaseOrderID & ControlChars.NewLine
            ' UNION ALL keeps identical line and charge rows, so each one is counted in the sums.
            sSQL &= "   UNION ALL " & ControlChars.NewLine
            sSQL &= "   SELECT " & ControlChars.NewLine
            sSQL &= "       P_Charge.NumField2 AS GLAccountID " & ControlChars.NewLine
            sSQL &= "     , POEC.Tax " & ControlChars.NewLine
            sSQL &= "     , 0 AS PreDiscountTax " & ControlChars.NewLine
            sSQL &= "     , 0 AS PreDiscountAmount " & ControlChars.NewLine
            sSQL &= "     , POEC.LocalChargeTotal AS LocalExtendedCost " & ControlChars.NewLine
            sSQL &= "     , POEC.ChargeTotal AS LineExtendedCost " & ControlChars.NewLine
            sSQL &= "     , 0 AS DiscountAmount " & ControlChars.NewLine
            sSQL &= "     , PO.CurrencyID " & ControlChars.NewLine
            sSQL &= "   FROM PurchaseOrderExtraCharges POEC " & ControlChars.NewLine
            sSQL &= "   LEFT JOIN PurchaseOrder PO ON PO.ID = POEC.PurchaseOrderID " & ControlChars.NewLine
            sSQL &= "   LEFT JOIN Param AS P_Charge ON P_Charge.ID = POEC.ChargeID " & ControlChars.NewLine
            sSQL &= "   WHERE POEC.PurchaseOrderID = " & lPurchaseOrderID & ControlChars.NewLine
            ' Only charges whose parameter has FlagField1 = 0 are included. Because the test is in
            ' the WHERE clause, charges with no matching parameter row drop out too.
            sSQL &= "   AND P_Charge.FlagField1 = 0 " & ControlChars.NewLine
            sSQL &= " ) AS Lines " & ControlChars.NewLine
            ' Gives one row per GL account and currency pair; lines whose category has no account
            ' are summed together under a null account.
            sSQL &= " GROUP BY GLAccountID, CurrencyID " & ControlChars.NewLine

            Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result is not an error, and the dataset is still returned.
            Dim eReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typDataset)
            If eReturn = TrueFalseErrorType.ErrorExists Then

                'Error
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing

            End If

            Return typDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Same totals for several orders at once, with WarehouseID added to the output and the
    ''' grouping so that orders from different warehouses stay apart. Here PreDiscountTax uses
    ''' LocalUnitCost and has no discount or tax adjustment. For example, qty 10, LocalUnitCost 4
    ''' and rate 15 give 6.
    ''' </summary>
    Public Shared Function GetDistributionDetail(lstlPurchaseOrderIDs As List(Of Long), typConnection As IConnectionVars) As DataSet
        Try

            Dim sbSQL As New Text.StringBuilder()
            sbSQL.AppendLine("SELECT")
            sbSQL.AppendLine("SUM(Tax) AS Tax")
            sbSQL.AppendLine(", SUM(PreDiscountTax) AS PreDiscountTax")
            sbSQL.AppendLine(", SUM(PreDiscountAmount) AS PreDiscountAmount")
            sbSQL.AppendLine(", SUM(LocalExtendedCost) AS LocalExtendedCost")
            sbSQL.AppendLine(", SUM(LineExtendedCost) AS LineExtendedCost")
            sbSQL.AppendLine(", SUM(DiscountAmount) AS DiscountAmount")
            sbSQL.AppendLine(", GLAccountID")
            sbSQL.AppendLine(", WarehouseID")
            sbSQL.AppendLine(", CurrencyID")
            sbSQL.AppendLine("FROM (")
            sbSQL.AppendLine("SELECT P_Category.NumField1 AS GLAccountID")
            sbSQL.AppendLine(", PurchaseOrderLine.Tax")

            If _typPODefaults Is Nothing Then
                _typPODefaults = New clsDefaultValueVar(typConnection, "PURCHASE_ORDER")
            End If

            Dim sQty As String
            ' Both branches must produce the same columns in the same order as the charge SELECT
            ' below, so that the UNION lines up.
            If _typPODefaults.GetValue_DefaultValue("IMPORT_DISCOUNT") = clsYesNoVar.Yes(typConnection) Then
                'Use the Qty if PO is already received or the qtyOrdered if not
                sQty = "CASE WHEN PO_Status.NumField1 = " & CInt(ePurchaseOrderStatus.Receipted) & " THEN PurchaseOrderLine.QtyReceived ELSE PurchaseOrderLine.QtyOrdered END"
                sbSQL.AppendLine(", " & sQty & " * PurchaseOrderLine.LocalUnitCost * P_Tax.NumField1 / 100 AS PreDiscountTax")
                sbSQL.AppendLine(", PurchaseOrderLine.LineTotal AS PreDiscountAmount")
                sbSQL.AppendLine(", " & sQty & " * PurchaseOrderLine.LocalUnitCost AS LocalExtendedCost")
                sbSQL.AppendLine(", " & sQty & " * PurchaseOrderLine.UnitCost AS LineExtendedCost")
                sbSQL.AppendLine(", PurchaseOrderLine.DiscountAmount")
            Else
                sbSQL.AppendLine(", 0 AS PreDiscountTax")
                sbSQL.AppendLine(", 0 AS PreDiscountAmount")
                sbSQL.AppendLine(", PurchaseOrderLine.LocalExtendedCost")
                sbSQL.AppendLine(", PurchaseOrderLine.LineExtendedCost")
                sbSQL.AppendLine(", 0 AS DiscountAmount")
            End If

            sbSQL.AppendLine(", PurchaseOrder.WarehouseID")
            sbSQL.AppendLine(", PurchaseOrder.CurrencyID")
            sbSQL.AppendLine("FROM  PurchaseOrderLine")
            sbSQL.AppendLine("LEFT JOIN Param P_Tax ON PurchaseOrderLine.TaxID = P_Tax.ID")
            sbSQL.AppendLine("LEFT JOIN Param P_Category ON P_Category.ID = PurchaseOrderLine.PurchaseCategoryID")
            sbSQL.AppendLine("LEFT JOIN PurchaseOrder ON PurchaseOrderLine.PurchaseOrderID = PurchaseOrder.ID")
            sbSQL.AppendLine("LEFT JOIN Param PO_Status ON PurchaseOrder.StatusID = PO_Status.ID")
            ' Joins the IDs into an IN list, so 3, 7 and 9 become "3, 7, 9". An empty list makes
            ' Aggregate throw, which the Catch reports before returning Nothing.
            sbSQL.AppendLine("WHERE PurchaseOrderLine.PurchaseOrderID IN (" & lstlPurchaseOrderIDs.Select(Function(x) x.ToString).Aggregate(Function(x, y) x & ", " & y).ToString & ")")
            sbSQL.AppendLine("UNION ALL")
            sbSQL.AppendLine("SELECT P_Charge.NumField2 AS GLAccountID")
            sbSQL.AppendLine(", PurchaseOrderExtraCharges.Tax")
            sbSQL.AppendLine(", 0 AS PreDiscountTax")
            sbSQL.AppendLine(", 0 AS PreDiscountAmount")
            ' These unaliased columns take their names from the first SELECT of the union, so they
            ' are summed as LocalExtendedCost and LineExtendedCost.
            sbSQL.AppendLine(", LocalChargeTotal")
            sbSQL.AppendLine(", ChargeTotal")
            sbSQL.AppendLine(", 0 AS DiscountAmount")
            sbSQL.AppendLine(", WarehouseID")
            sbSQL.AppendLine(", CurrencyID")
            sbSQL.AppendLine("FROM PurchaseOrderExtraCharges")
            sbSQL.AppendLine("LEFT JOIN Param P_Charge ON P_Charge.ID = PurchaseOrderExtraCharges.ChargeID")
            sbSQL.AppendLine("LEFT JOIN PurchaseOrder ON PurchaseOrderExtraCharges.PurchaseOrderID = PurchaseOrder.ID")
            sbSQL.AppendLine("WHERE PurchaseOrderExtraCharges.PurchaseOrderID IN (" & lstlPurchaseOrderIDs.Select(Function(x) x.ToString).Aggregate(Function(x, y) x & ", " & y).ToString & ")")
            sbSQL.AppendLine("AND P_Charge.FlagField1 = 0")
            sbSQL.AppendLine(") AS Lines")
            ' Grouping now also splits by warehouse, so the same account appears once per
            ' warehouse and currency.
            sbSQL.AppendLine("GROUP BY GLAccountID, WarehouseID, CurrencyID")

            Dim typDataset As DataSet = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)

            Dim eReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typDataset)
            If eReturn = TrueFalseErrorType.ErrorExists Then

                'Error
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing

            End If

            Return typDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns an INNER JOIN fragment for a query over WMS_ProdWHBatchBin, which must use that
    ''' exact table name. It matches rows against the unpackaged stock subquery on product,
    ''' principal, warehouse, bin and batch, with nonzero quantity only.
    ''' </summary>
    Public Shared Function GetSQL_PackageExtraJoins(ByVal lPurchaseOrderID As Long, _
                                                    ByVal lWarehouseID As Long, _
                                                    ByVal typConnection As IConnectionVars) As String

        Dim strJoin As String = ""

        Try

            'We have to match how we "Create Purchase Order Batches".
            'To do this we take into account the ChildModuleID.
            'This has to be done in a subquery which effectively returns our "Unpackaged Stock"
            strJoin = "INNER JOIN ( " & vbNewLine
            ' The subquery text is inserted directly, so it must be a complete SELECT exposing the
            ' columns used in the ON clause.
            strJoin &= GetSQL_UnpackagedStock(lPurchaseOrderID, lWarehouseID, typConnection)
            strJoin &= " ) AS JoinTable ON JoinTable.ProductID = WMS_ProdWHBatchBin.ProductID " & vbNewLine
            strJoin &= " And JoinTable.PrincipalID = WMS_ProdWHBatchBin.PrincipalID " & vbNewLine
            strJoin &= " And JoinTable.WarehouseID = WMS_ProdWHBatchBin.WarehouseID " & vbNewLine
            strJoin &= " And JoinTable.BinLocationID = WMS_ProdWHBatchBin.BinLocationID " & vbNewLine
            strJoin &= " And JoinTable.SerialBatch = WMS_ProdWHBatchBin.Serial_Batch " & vbNewLine
            ' A plain = never matches two NULLs, so undated batches need the explicit IS NULL pair
            ' to join.
            strJoin &= " And (JoinTable.UseByDate = WMS_ProdWHBatchBin.UseByDate Or (JoinTable.UseByDate Is NULL And WMS_ProdWHBatchBin.UseByDate Is NULL)) "
            strJoin &= " And (JoinTable.MfgDate = WMS_ProdWHBatchBin.MfgDate Or (JoinTable.MfgDate Is NULL And WMS_ProdWHBatchBin.MfgDate Is NULL)) "
            strJoin &= " And JoinTable.Quantity <> 0 " & vbNewLine

        Catch ex As Exception

            ' On failure, a statement that runs LogCriticalError with this method's name is
            ' returned in place of the join text.
            strJoin = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strJoin

    End Function


    ''' <summary>
    ''' Looks up a purchase order by its order number (code) or reference (description) for the advanced text boxes (iGetDetails). A Code or Description search
    ''' that matches more than one row fills nothing and returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Searches table PurchaseOrder, using OrderNo as the code column and Reference as the
        ' description column; the shared helper fills the ByRef values.
        Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "PurchaseOrder", "OrderNo", "Reference", False, "", chlHandler)
    End Function
End Class
