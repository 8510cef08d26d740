' Stores purchase order cost update records and, once a record is in the Updated status, applies
' its extra charges to the purchase orders it names and recalculates product costs from them.
' Insert and Update open one transaction on the shared connector, write the header row and save
' the extra-charge child rows through two helper classes. When the status is Updated they call
' UpdatePurchaseOrderCosts, which runs UpdateProductCosts for each order; every step uses the same
' connector before a single commit or rollback. Reads go through GetSQL_PurchaseOrderCostUpdate
' and Populate_PurchaseOrderCostUpdate, and errors are reported through chlHandler.Err_Handler and
' surface as False or an empty entity.
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports ManageParameters

''' <summary>
''' Every data member is Shared; the one instance method serves lookups through the
''' AdvancedTextBox.iGetDetails interface.
''' </summary>
Public Class clsPurchaseOrderCostUpdate
    Implements AdvancedTextBox.iGetDetails

#Region " PopulateObject"

    ''' -----------------------------------------------------------------------------
    ''' <summary>Populate the object class from the given dataset.</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_PurchaseOrderCostUpdate(ByVal dtsDataset As DataSet, ByVal typConnection As IConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderCostUpdate
        ' A new, empty entity is returned whenever the dataset is empty or faulty, so callers get
        ' default fields such as ID 0 rather than Nothing.
        Dim typPurchaseOrderCostUpdate As New cls_PurchaseOrderCostUpdate

        Try
            ' There is no branch for the True (empty) result, so an empty dataset returns the
            ' blank entity without any message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorPresent
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    'Populate the command object
                    'iRow is just to synch with INDENTURE. Because in INDENTURE the data given may includes INPUTNAME column as well. 
                    'In LANTAVIA the dataset may have extra column than actual object like PurchaseOrderCostUpdate.Name
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID, CreatedByID, LastUserID and StatusID are converted without a DBNull
                        ' check, so a null in one of them throws; the Catch reports it and the
                        ' partly filled entity is still returned.
                        typPurchaseOrderCostUpdate.ID = CLng(.Item("ID"))
                        typPurchaseOrderCostUpdate.UpdateNo = .Item("UpdateNo").ToString
                        typPurchaseOrderCostUpdate.CreatedByID = CLng(.Item("CreatedByID"))
                        ' The two date columns are nullable; when null, the entity keeps its
                        ' default date.
                        If Not IsDBNull(.Item("DateEntered")) Then typPurchaseOrderCostUpdate.DateEntered = CDate(.Item("DateEntered"))
                        typPurchaseOrderCostUpdate.LastUserID = CLng(.Item("LastUserID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typPurchaseOrderCostUpdate.LastUpdated = CDate(.Item("LastUpdated"))
                        typPurchaseOrderCostUpdate.StatusID = CLng(.Item("StatusID"))
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returned on every path, including after an error, so callers cannot tell failure from an
        ' empty result by the return value alone.
        Return typPurchaseOrderCostUpdate

    End Function

#End Region

#Region " UPDATE SQL "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Updates the object using update SQL from existing class</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdatePurchaseOrderCostUpdate(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, ByVal typConnection As IConnectionVars, Optional ByVal bFromGSTFix As Boolean = False) As Boolean
        ' The function name holds the running result: each later step runs only while it is still
        ' True, and it becomes the return value.
        UpdatePurchaseOrderCostUpdate = False

        Try
            Dim sSQL As String = ""

            ' The header, child-charge and cost SQL are all executed on this connector before the
            ' single commit or rollback below, so one failure undoes all of them.
            typConnection.dbcConnector.BeginTransaction()

            'Updates PurchaseOrderCostUpdate
            sSQL = GetSQL_Update_PurchaseOrderCostUpdate(typPurchaseOrderCostUpdate, typConnection)
            ' The header row is written first because the status test below reads the status this
            ' call is saving.
            UpdatePurchaseOrderCostUpdate = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The GST fix path re-saves only the header and recalculates costs; the extra-charge
            ' child rows are left as they are.
            If Not bFromGSTFix Then
                ' Each child save runs only if everything before it succeeded, so the first False
                ' stops the chain.
                If UpdatePurchaseOrderCostUpdate Then UpdatePurchaseOrderCostUpdate = clsPurchaseOrderCostUpdateExtraCharges.SavePurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdate, typConnection)
                'Update Extra charge lines to PurchaseOrderCostUpdateLineExtraCharge table
                If UpdatePurchaseOrderCostUpdate Then UpdatePurchaseOrderCostUpdate = clsPurchaseOrderCostUpdateLineExtraCharge.SavePurchaseOrderCostUpdateLineExtraCharges(typPurchaseOrderCostUpdate, typConnection)
            End If

            'As it is being updated based on the status value,it needs to be saved before this code
            If UpdatePurchaseOrderCostUpdate And typPurchaseOrderCostUpdate.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Updated, ReturnTypes.NumField1, False) Then
                ' Reached only when the saves succeeded and StatusID equals the ID that the status
                ' parameter maps to Updated. Because the condition uses And, not AndAlso, GetID is
                ' evaluated even after a failure.
                UpdatePurchaseOrderCostUpdate = UpdatePurchaseOrderCosts(typPurchaseOrderCostUpdate, typConnection, bFromGSTFix)
            End If

            ' The result of the commit itself becomes the return value, so a failed commit also
            ' takes the rollback branch below.
            If UpdatePurchaseOrderCostUpdate Then UpdatePurchaseOrderCostUpdate = typConnection.dbcConnector.CommitTransaction()

            ' Any False result rolls back the whole transaction and reports the error stored on
            ' the connector.
            If Not UpdatePurchaseOrderCostUpdate Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception at any step also rolls back, so no part of the header, charges or costs
            ' stays written.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " INSERT SQL "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Insert the object using insert SQL from existing class</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function InsertPurchaseOrderCostUpdate(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, ByVal typConnection As IConnectionVars) As Boolean
        ' Follows the same chained-result pattern as UpdatePurchaseOrderCostUpdate, inside its own
        ' transaction.
        InsertPurchaseOrderCostUpdate = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            ' The update number is generated on the server in the same batch: the SQL declares a
            ' variable, and the insert SQL refers to it by name instead of a literal.
            sSQL = "DECLARE @UpdateNo AS NVarchar(20) "
            ' GenerateNumber returns SQL text that is wrapped in brackets as a subquery.
            ' GetSQL_Insert_PurchaseOrderCostUpdate therefore only works when this DECLARE/SET
            ' prefix comes before it.
            sSQL += "SET @UpdateNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "PURCHASE_ORDER_COST_UPDATE") & ")" & vbNewLine
            sSQL += GetSQL_Insert_PurchaseOrderCostUpdate(typPurchaseOrderCostUpdate, typConnection)
            ' After this batch runs, the connector's Identity is copied into the entity's ID. This
            ' must happen before the child savers below run, because they receive the entity and
            ' need its new ID.
            InsertPurchaseOrderCostUpdate = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Get the id of the row just inserted
            If InsertPurchaseOrderCostUpdate Then typPurchaseOrderCostUpdate.ID = typConnection.dbcConnector.Identity

            'Update Extra charges to PurchaseOrderCostUpdateExtraCharges table
            If InsertPurchaseOrderCostUpdate Then InsertPurchaseOrderCostUpdate = clsPurchaseOrderCostUpdateExtraCharges.SavePurchaseOrderCostUpdateExtraCharges(typPurchaseOrderCostUpdate, typConnection)

            'Update Extra charge lines to PurchaseOrderCostUpdateLineExtraCharge table
            If InsertPurchaseOrderCostUpdate Then InsertPurchaseOrderCostUpdate = clsPurchaseOrderCostUpdateLineExtraCharge.SavePurchaseOrderCostUpdateLineExtraCharges(typPurchaseOrderCostUpdate, typConnection)

            'As it is being updated based on the status value,it needs to be saved before this code
            If InsertPurchaseOrderCostUpdate And typPurchaseOrderCostUpdate.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Updated, ReturnTypes.NumField1, False) Then
                ' A record inserted directly in the Updated status has its costs applied at once,
                ' always on the normal (non-GST) path.
                InsertPurchaseOrderCostUpdate = UpdatePurchaseOrderCosts(typPurchaseOrderCostUpdate, typConnection, False)
            End If
            'Retrieve the update number and update the object
            If InsertPurchaseOrderCostUpdate Then
                Dim Def As DataSet
                ' The row is read by the identity just assigned; this read happens before the
                ' commit below.
                Def = typConnection.dbcConnector.GetDataSet("SELECT UpdateNo FROM PurchaseOrderCostUpdate WHERE ID = " & CStr(typPurchaseOrderCostUpdate.ID))

                ' Only a non-empty result copies UpdateNo; an empty or faulty read leaves the
                ' entity's UpdateNo unchanged and does not fail the insert.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(Def)
                    Case TrueFalseErrorType.False
                        typPurchaseOrderCostUpdate.UpdateNo = Def.Tables(0).Rows(0).Item("UpdateNo").ToString
                End Select
            End If

            ' The commit result becomes the return value.
            If InsertPurchaseOrderCostUpdate Then InsertPurchaseOrderCostUpdate = typConnection.dbcConnector.CommitTransaction()

            If Not InsertPurchaseOrderCostUpdate Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after being reported, so it does not
                ' show up again on a later call.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Updates costs in PurchaseOrderLine and ProductCost tables,No change to stock on hand value</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdatePurchaseOrderCosts(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, ByVal typConnection As IConnectionVars, bFromGSTFix As Boolean) As Boolean
        Try
            ' Two-level grouping of the line extra charges: purchase order ID, then extra charge
            ' ID, then summed ProductCost. For example, lines (PO 10, charge 3, 5.00), (PO 10,
            ' charge 3, 2.50) and (PO 11, charge 4, 1.00) give {10: {3: 7.50}, 11: {4: 1.00}}.
            Dim decExtraChargeDict As New Dictionary(Of Long, Dictionary(Of Long, Decimal))
            ' Holds each purchase order ID once, in first-seen order. UpdateProductCosts uses it
            ' to skip re-averaging orders that this cost update already handles itself.
            Dim lstPurchaseOrders As New List(Of Long)
            Dim typPurchaseOrder As cls_PurchaseOrder
            Dim typPurchaseOrderExtraCharges As cls_PurchaseOrderExtraCharges
            Dim decAvgPricePerUnit As Decimal
            Dim decTaxRate As Decimal
            Dim sSQL As String = ""
            Dim decTotalExtraCharges As Decimal

            ' A charge line creates its order's inner dictionary the first time its
            ' PurchaseOrderID is seen.
            For Each typPurchaseOrderCostUpdateLineExtraCharge In typPurchaseOrderCostUpdate.LineExtraCharges
                If Not decExtraChargeDict.ContainsKey(typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID) Then
                    decExtraChargeDict.Add(typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID, New Dictionary(Of Long, Decimal))
                    lstPurchaseOrders.Add(typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID)
                End If
                ' Each charge ID starts at 0 so the += below can add to it.
                If Not decExtraChargeDict(typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID).ContainsKey(typPurchaseOrderCostUpdateLineExtraCharge.ExtraChargeID) Then
                    decExtraChargeDict(typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID).Add(typPurchaseOrderCostUpdateLineExtraCharge.ExtraChargeID, 0)
                End If
                ' Amounts add up, so several lines for the same order and charge collapse into one
                ' total.
                decExtraChargeDict(typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID)(typPurchaseOrderCostUpdateLineExtraCharge.ExtraChargeID) += typPurchaseOrderCostUpdateLineExtraCharge.ProductCost
            Next

            ' Each order in this update is processed in turn; a False from any step returns at
            ' once and leaves the rollback to the caller.
            For Each key In decExtraChargeDict.Keys
                typPurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(key, typConnection)
                ' The order's local extra-charge total is taken before this update adds to it.
                ' UpdateProductCosts uses this earlier total as the freight amount to allocate.
                decTotalExtraCharges = typPurchaseOrder.LocalTotalExtraCharges
                ' Loads the order's existing extra-charge lines onto the entity before the order
                ' is changed and saved below.
                clsPurchaseOrderExtraCharges.PopulateExtraChargesLines(typPurchaseOrder, typConnection)

                'get conversion rate for converting extra charges to overseas currency(that is buy currency)
                decAvgPricePerUnit = CDec(typPurchaseOrder.BuyExchangeRate)
                ' The buy exchange rate is inverted when positive. For example, 0.8 becomes 1.25;
                ' dividing a local amount by 1.25 then equals multiplying it by 0.8, which gives
                ' the amount in the buy currency.
                If decAvgPricePerUnit > 0 Then
                    decAvgPricePerUnit = 1 / decAvgPricePerUnit
                End If

                ' On the GST fix path no charge rows are added and the order header is not
                ' changed; only product costs are recalculated.
                If Not bFromGSTFix Then
                    'Add extra charges to PurchaseOrderExtraCharges table
                    For Each lExtraChargeID In decExtraChargeDict(key).Keys
                        typPurchaseOrderExtraCharges = New cls_PurchaseOrderExtraCharges
                        typPurchaseOrderExtraCharges.ChargeID = lExtraChargeID
                        ' The tax ID for the charge is read from the PURCHASE_CHARGE parameter,
                        ' looked up by the charge ID.
                        typPurchaseOrderExtraCharges.ChargeTaxID = CLng(clsParamVar.GetNumericValue(typConnection, "PURCHASE_CHARGE", ReturnTypes.Description, CStr(lExtraChargeID), ReturnTypes.ID, False))
                        ' The grouped local amount becomes the charge's local total. With rate 0.8
                        ' and local 100.00, the next line gives a buy-currency ChargeTotal of
                        ' 80.00.
                        typPurchaseOrderExtraCharges.LocalChargeTotal = CDbl(decExtraChargeDict(key)(lExtraChargeID))
                        typPurchaseOrderExtraCharges.ChargeTotal = CDbl(gcmlFunction.RoundNumber(CDec(typPurchaseOrderExtraCharges.LocalChargeTotal) / decAvgPricePerUnit))
                        ' The tax rate is the NumField1 value of the TAX parameter for the
                        ' charge's tax ID, held as a percentage.
                        decTaxRate = CDec(clsParamVar.GetNumericValue(typConnection, "TAX", ReturnTypes.Description, CStr(typPurchaseOrderExtraCharges.ChargeTaxID), ReturnTypes.NumField1, False))

                        ' A rate of zero or less leaves Tax at its default. For example, 15
                        ' becomes 0.15, and 80.00 × 0.15 gives a tax of 12.00 in the buy currency.
                        If decTaxRate > 0 Then
                            decTaxRate /= 100
                            typPurchaseOrderExtraCharges.Tax = CDbl(gcmlFunction.RoundNumber(CDec(typPurchaseOrderExtraCharges.ChargeTotal) * decTaxRate))
                        End If
                        'inserting purchaseorderid for extracharge save
                        typPurchaseOrderExtraCharges.PurchaseOrderID = typPurchaseOrder.ID
                        ' Each charge adds to the order's totals in both currencies, so the order
                        ' header stays equal to the sum of its charges.
                        typPurchaseOrder.LocalTotalExtraCharges = CDec(typPurchaseOrder.LocalTotalExtraCharges) + CDec(typPurchaseOrderExtraCharges.LocalChargeTotal)
                        typPurchaseOrder.TotalExtraCharges = CDec(typPurchaseOrder.TotalExtraCharges) + CDec(typPurchaseOrderExtraCharges.ChargeTotal)
                        typPurchaseOrder.Tax = CDec(typPurchaseOrder.Tax) + CDec(typPurchaseOrderExtraCharges.Tax)
                        ' Local tax is the buy-currency tax converted back with the inverted rate,
                        ' e.g. 12.00 × 1.25 = 15.00.
                        typPurchaseOrder.LocalTax = CDec(typPurchaseOrder.LocalTax) + gcmlFunction.RoundNumber(typPurchaseOrderExtraCharges.Tax * CDbl(decAvgPricePerUnit))
                        typPurchaseOrder.TotalAmount = CDbl(CDec(typPurchaseOrder.TotalAmount)) + typPurchaseOrderExtraCharges.ChargeTotal
                        typPurchaseOrder.LocalTotalAmount = CDbl(CDec(typPurchaseOrder.LocalTotalAmount)) + typPurchaseOrderExtraCharges.LocalChargeTotal
                        ' Marks the order's costs as updated; DoesEarlierNotUpdatedRecordExist
                        ' searches for orders whose CostsNotUpdated is still Yes.
                        typPurchaseOrder.CostsNotUpdated = YesNoType.No

                        typPurchaseOrder.LastUpdatedByID = typConnection.chlHandler.UserID
                        ' One PurchaseOrderExtraCharges row is inserted per charge ID. A failed
                        ' insert returns False right away, and the caller then rolls back.
                        sSQL = clsPurchaseOrderExtraCharges.GetSQL_Insert_PurchaseOrderExtraCharges(typPurchaseOrderExtraCharges, typConnection)
                        If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                            Return False
                        End If
                    Next
                    ' The order header is saved once, after all its charges have been added to the
                    ' totals.
                    sSQL = clsPurchaseOrder.GetSQL_Update_PurchaseOrder(typPurchaseOrder, typConnection)

                    If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                        Return False
                    End If
                End If

                ' Product costs are recalculated for this order on both paths, using the
                ' extra-charge total taken before this update changed it.
                If Not UpdateProductCosts(typPurchaseOrderCostUpdate, typPurchaseOrder, typConnection, lstPurchaseOrders, decTotalExtraCharges, bFromGSTFix) Then Return False
            Next

            ' Reached only when every order succeeded; any exception falls through to return
            ' False.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Updates costs in PurchaseOrderLine and ProductCost tables,No change to stock on hand value</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Shared Function UpdateProductCosts(typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, typPurchaseOrder As cls_PurchaseOrder, typConnection As IConnectionVars, lstPurchaseOrders As List(Of Long), decOrigLocalTotalExtraCharges As Decimal, bFromGSTFix As Boolean) As Boolean
        Try
            ' Both dictionaries are keyed by product and hold only this order's lines: cost of
            ' goods as local extended cost, and the extra charges assigned to that product.
            Dim decCostGoodsDict As New Dictionary(Of Long, Decimal)
            ' Products in this dictionary are the only ones whose costs are recalculated below.
            Dim decExtraChargeDict As New Dictionary(Of Long, Decimal)
            Dim lAveragePricingMethodID As Long
            Dim lAveragePricingMethod As eCostUpdateMethod
            Dim bIncludeFreightInCostingConversionRate As Boolean
            Dim typProductCost As cls_ProductCost
            Dim typPreviousProductCost As cls_ProductCost
            Dim sSQL As String = ""
            Dim decCostPrice As Decimal
            Dim decNewCost As Decimal
            Dim bSuccessFlag As Boolean
            Dim decAvgPricePerUnit As Decimal
            Dim decStockCostValue As Decimal
            Dim dSOHQty As Decimal
            Dim decQty As Decimal
            Dim lPreferredPrecision As Integer
            Dim ProductID As Long
            Dim lPurchaseOrderLineID As Long
            Dim decOverseasAllocation As Decimal

            'Get public parameters and other details
            lAveragePricingMethodID = clsClientPreferences.GetClientPrefDefaultID("BUY_COST_UPDATE_METHOD", typConnection)
            ' The BUY_COST_UPDATE_METHOD client preference, mapped through COST_UPDATE_METHOD,
            ' chooses between the weighted-average and receipt-only formulas below.
            lAveragePricingMethod = CType(clsParamVar.GetEnum(typConnection, "COST_UPDATE_METHOD", lAveragePricingMethodID, ReturnTypes.NumField1, False), eCostUpdateMethod)

            ' The rounding precision is clamped: 0 or anything above 6 becomes 6, so 4 stays 4 and
            ' 8 becomes 6.
            lPreferredPrecision = CInt(clsClientPreferences.GetClientPrefDefaultID("COST_PRECISION_RESULT", typConnection))
            If lPreferredPrecision = 0 Or lPreferredPrecision > 6 Then
                lPreferredPrecision = 6
            End If

            ' Overseas and local orders each have their own preference for whether freight is
            ' added to product cost.
            If typPurchaseOrder.OverseasOrder = YesNoType.Yes Then
                If clsClientPreferences.GetClientPrefDefaultID("OVERSEAS_INC_FREIGHT", typConnection) = clsYesNoVar.Yes(typConnection) Then bIncludeFreightInCostingConversionRate = True
            Else
                If clsClientPreferences.GetClientPrefDefaultID("LOCAL_INC_FREIGHT", typConnection) = clsYesNoVar.Yes(typConnection) Then bIncludeFreightInCostingConversionRate = True
            End If

            ' Only charge lines of the current order are used; lines of other orders in the same
            ' update are handled on their own pass.
            For Each typPurchaseOrderCostUpdateLineExtraCharge In typPurchaseOrderCostUpdate.LineExtraCharges
                If typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderID = typPurchaseOrder.ID Then
                    ' Each product is given a 0 entry in both dictionaries before anything is
                    ' added.
                    If Not decCostGoodsDict.ContainsKey(typPurchaseOrderCostUpdateLineExtraCharge._ProductID) Then
                        decCostGoodsDict.Add(typPurchaseOrderCostUpdateLineExtraCharge._ProductID, 0)
                    End If
                    If Not decExtraChargeDict.ContainsKey(typPurchaseOrderCostUpdateLineExtraCharge._ProductID) Then
                        decExtraChargeDict.Add(typPurchaseOrderCostUpdateLineExtraCharge._ProductID, 0)
                    End If
                    ' lPurchaseOrderLineID holds the previous line's ID, starting at 0. Goods cost
                    ' is added only when the line changes, so a purchase order line with charges A
                    ' 3.00 and B 2.00 and extended cost 50.00 adds 50.00 once. This relies on the
                    ' lines of one purchase order line being next to each other.
                    If lPurchaseOrderLineID <> typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderLineID Then
                        decCostGoodsDict(typPurchaseOrderCostUpdateLineExtraCharge._ProductID) += typPurchaseOrderCostUpdateLineExtraCharge._LocalExtendedCost
                    End If
                    ' Every charge line adds its own ProductCost, so that example gives 5.00 of
                    ' extra charges for the product.
                    decExtraChargeDict(typPurchaseOrderCostUpdateLineExtraCharge._ProductID) += typPurchaseOrderCostUpdateLineExtraCharge.ProductCost
                    lPurchaseOrderLineID = typPurchaseOrderCostUpdateLineExtraCharge.PurchaseOrderLineID
                End If
            Next

            'Get the current stock on hand and the received quantity of each product of the order
            sSQL &= " SELECT PurchaseOrderLine.ProductID, MAX(PurchaseOrderLine.CurrentStockOnHand) AS CurrentStockOnHand "
            ' One row per product: received, non-promotional lines of this order, with the largest
            ' recorded CurrentStockOnHand and the total SOHQtyReceived.
            sSQL &= " , SUM(SOHQtyReceived) AS SOHQtyReceived FROM PurchaseOrderLine "
            sSQL &= " INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL &= " WHERE PurchaseOrderLine.PurchaseOrderID = " & CStr(typPurchaseOrder.ID)
            sSQL &= " AND PurchaseOrderLine.PromotionPriceID = 0 "
            sSQL &= " AND PurchaseOrderLine.QtyReceived <> 0 "
            sSQL &= " GROUP BY PurchaseOrderLine.ProductID "

            Dim dtinPOL As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            ' A failed query returns False without changing any cost.
            If dtinPOL Is Nothing OrElse dtinPOL.Table Is Nothing Then Return False

            ' Each product with charges in this order is recalculated on its own, inside the
            ' caller's transaction.
            For Each ProductID In decCostGoodsDict.Keys
                ' Fetches the product's cost row effective at the order's receipt date; this is
                ' the row that is saved again below.
                typProductCost = clsProductCost.GetProductCost(typPurchaseOrder.ReceiptDate, ProductID, typConnection.chlHandler, typConnection.prmParameters)

                ' On the GST fix path the old cost comes from the day before receipt, so the cost
                ' this order wrote earlier is not used as the starting point.
                If bFromGSTFix Then
                    typPreviousProductCost = clsProductCost.GetProductCost(typPurchaseOrder.ReceiptDate.AddDays(-1), ProductID, typConnection.chlHandler, typConnection.prmParameters)
                    decCostPrice = CDec(typPreviousProductCost.CostPrice)
                Else
                    decCostPrice = CDec(typProductCost.CostPrice)
                End If
                ' A blank cost record is given the product ID so the saved row belongs to this
                ' product.
                If typProductCost.ProductID = 0 Then typProductCost.ProductID = ProductID

                'Recalculate pricing provisional cost values or incorrectly updated POCU costs
                If typProductCost.ProvisionalFlag = YesNoType.Yes Or (bFromGSTFix And typProductCost.ReferenceID = typPurchaseOrder.ID) Then
                    ' Reached for provisional cost rows, or on the GST fix path for rows this
                    ' order created. With freight included, the product gets a share of the
                    ' order's earlier extra charges equal to its share of the order subtotal:
                    ' goods 200, subtotal 1000 and extra 50 give 10.
                    If bIncludeFreightInCostingConversionRate Then
                        ' A zero subtotal skips the allocation, which avoids dividing by zero.
                        If typPurchaseOrder.LocalSubTotal <> 0 Then
                            decOverseasAllocation = CDec(decCostGoodsDict(ProductID) / typPurchaseOrder.LocalSubTotal * decOrigLocalTotalExtraCharges)
                        End If
                    End If

                    ' The filter narrows the view to this product's single grouped row.
                    dtinPOL.RowFilter = "ProductID = " & CStr(ProductID)
                    If dtinPOL.Count > 0 Then
                        dSOHQty = CDec(dtinPOL.Item(0).Item("CurrentStockOnHand"))
                        decQty = CDec(dtinPOL.Item(0).Item("SOHQtyReceived"))
                    Else
                        ' A product with no received, non-promotional line is treated as having no
                        ' stock and no received quantity.
                        dSOHQty = 0
                        decQty = 0
                    End If

                    Select Case lAveragePricingMethod
                        ' Worked example: old cost 4, stock 10, extra 5, goods 50, allocation 10,
                        ' received 13. Stock value is 40 + 5 + 50 + 10 = 105, the new landed unit
                        ' cost is 65 / 13 = 5, stock becomes 23, and the average is 105 / 23 =
                        ' 4.565217 at precision 6.
                        Case eCostUpdateMethod.Weighted_Average
                            'Need to update stock cost value only where average costing is activated and stock quantity > 0
                            decStockCostValue = decCostPrice * dSOHQty
                            decStockCostValue = decStockCostValue + decExtraChargeDict(ProductID) 'Such extra charges should not add to PurchaseOrderLine.LocalLandedUnitCost as landedunitcost is used to calculate stock on hand in the current method
                            decStockCostValue = decStockCostValue + decCostGoodsDict(ProductID) + decOverseasAllocation
                            decNewCost = decExtraChargeDict(ProductID) + decCostGoodsDict(ProductID) + decOverseasAllocation
                            ' A zero received quantity leaves the new landed cost as the undivided
                            ' total.
                            If decQty <> 0 Then
                                decNewCost = decNewCost / decQty
                            End If

                            dSOHQty += decQty 'In the current method,but in weighted method, PurchaseOrderLine.CurrentStockOnHand includes this qty(sohqtyreceived)
                            ' With zero or negative stock the average is not recalculated, so it
                            ' keeps its value from earlier in the loop.
                            If dSOHQty > 0 Then
                                decAvgPricePerUnit = gcmlFunction.RoundNumber(decStockCostValue / dSOHQty, lPreferredPrecision)
                            End If

                        ' Only this receipt's costs count, so the same charges give (5 + 50 + 10)
                        ' / 13 = 5 whatever the stock on hand.
                        Case eCostUpdateMethod.Using_Receipt_Only
                            decStockCostValue = decExtraChargeDict(ProductID) 'Such extra charges should not add to PurchaseOrderLine.LocalLandedUnitCost as landedunitcost is used to calculate stock on hand in the current method
                            decStockCostValue = decStockCostValue + decCostGoodsDict(ProductID) + decOverseasAllocation
                            decAvgPricePerUnit = gcmlFunction.RoundNumber(decStockCostValue / decQty, lPreferredPrecision)
                    End Select

                    ' The cost row now takes the recalculated average and the date part of the
                    ' receipt date, dropping any time of day.
                    typProductCost.CostPrice = decAvgPricePerUnit
                    typProductCost.EffectiveDate = typPurchaseOrder.ReceiptDate.Date

                    'If there is no earlier NOT updated record then the record do not provisional anymore
                    If Not DoesEarlierNotUpdatedRecordExist(ProductID, typPurchaseOrder.ID, typPurchaseOrder.ReceiptDate, typConnection) Then
                        ' The row stops being provisional only when no receipted order on or
                        ' before this receipt date still has CostsNotUpdated set to Yes for the
                        ' product.
                        typProductCost.ProvisionalFlag = YesNoType.No
                    End If

                    typProductCost.UserID = typConnection.chlHandler.UserID
                    ' SQL to save this cost row; the statements below are added to it and run as
                    ' one batch.
                    sSQL = clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)

                    'update unit cost for later transactions
                    If Not bFromGSTFix Then
                        ' Provisional cost rows for the product dated after this receipt take the
                        ' same price. The GST fix path leaves later rows untouched.
                        sSQL &= vbNewLine & " UPDATE ProductCost SET CostPrice = " & CStr(typProductCost.CostPrice) & " WHERE ProductID = " & CStr(ProductID)
                        sSQL &= " AND ProvisionalFlag = " & CStr(YesNoType.Yes) & " AND EffectiveDate > " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate.Date)
                    End If
                    bSuccessFlag = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bSuccessFlag Then
                        'Updates PurchaseOrderLine.LocalLandedUnitCost and update related tables
                        sSQL = "UPDATE PurchaseOrderLine SET LocalLandedUnitCost = " & CStr(decNewCost)
                        sSQL &= " WHERE PurchaseOrderID = " & CStr(typPurchaseOrder.ID)
                        sSQL &= " AND ProductID = " & CStr(ProductID) & vbNewLine

                        sSQL &= clsPurchaseOrderLine.GetSQL_UpdateRelatedTablesAfterCostChange(typPurchaseOrder, ProductID, typConnection)
                        bSuccessFlag = typConnection.dbcConnector.ExecTransaction(sSQL)

                        ' Stock is revalued from the old cost to the new average only after the
                        ' cost and line updates succeed.
                        If bSuccessFlag Then bSuccessFlag = clsPurchaseOrderLine.SaveStockRevaluations(ProductID, typPurchaseOrder, decCostPrice, decAvgPricePerUnit, False, False, typConnection)
                    End If


                    ' The first failed product stops the method; the caller's rollback undoes the
                    ' products already done.
                    If Not bSuccessFlag Then Return False
                End If
            Next

            'Need to active distribution update flag to update SOH distribution as the costs changed
            If bSuccessFlag Then
                ' bSuccessFlag is set only inside the recalculation branch, so this block runs
                ' only when at least one product was recalculated. Such products have changed
                ' costs, and their stock distributions for this document are flagged for
                ' redistribution.
                sSQL = "UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & CStr(YesNoType.Yes) & " WHERE DocumentID = " & CStr(typPurchaseOrder.ID)
                ' When the order's financial status maps to parameter value 5, the credit-note
                ' distribution rows are flagged; otherwise the invoiced-order rows are flagged.
                If typPurchaseOrder.FinancialStatusID = clsParamVar.GetID(typConnection, "PURCHASE_ORDER_FIN_STATUS", 5, ReturnTypes.NumField1, False) Then
                    sSQL &= " AND DocumentType = " & CStr(eStockDistributionType.PurchaseCreditNote)
                Else
                    sSQL &= " AND DocumentType = " & CStr(eStockDistributionType.PurchaseOrderInvoiced)
                End If
                ' A failed flag update returns False so the caller rolls back.
                bSuccessFlag = typConnection.dbcConnector.ExecTransaction(sSQL)

                If Not bSuccessFlag Then Return False

                ' Later cost rows that other purchase orders created for the same products depend
                ' on these costs, so those orders are averaged again; the GST fix path skips this.
                If Not bFromGSTFix Then
                    'Update costs of all other purchases orders where the costs are updated,and
                    'effective date after the receipt date of this order
                    sSQL = "SELECT DISTINCT ReferenceID FROM ProductCost WHERE EffectiveDate > " & typConnection.dbcConnector.Date2SQL(typPurchaseOrder.ReceiptDate) & " AND ProvisionalFlag = 0 "
                    sSQL &= " AND ReferenceTypeID = " & CStr(clsParamVar.GetID(typConnection, "PRODUCT_COST_TYPE", eProductCostType.PurchaseOrder, ReturnTypes.NumField1, False))
                    ' The product list comes from the dictionary keys, which cannot be empty here
                    ' because at least one product was recalculated.
                    sSQL &= " AND ProductID In (" & String.Join(",", decCostGoodsDict.Keys) & ") "

                    Dim dtsRef As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRef)
                        Case TrueFalseErrorType.ErrorPresent
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        ' No later cost rows means nothing further to recalculate.
                        Case TrueFalseErrorType.True
                            Return True
                        Case TrueFalseErrorType.False
                            For Each drRow As DataRow In dtsRef.Tables(0).Rows
                                ' Orders in this cost update are skipped because the outer loop in
                                ' UpdatePurchaseOrderCosts processes them.
                                If lstPurchaseOrders.Contains(CLng(drRow("ReferenceID"))) Then Continue For
                                ' Each later order is reloaded with its lines and averaged again
                                ' with the same freight setting, in the same transaction.
                                Dim POID As cls_PurchaseOrder = clsPurchaseOrder.GetPurchaseOrder(drRow("ReferenceID"), typConnection)
                                clsPurchaseOrderLine.PopulatePurchaseOrderLines(POID, typConnection, False)
                                clsPurchaseOrderLine.UpdateAverageCost(POID, False, bIncludeFreightInCostingConversionRate, typConnection, False, True)
                            Next
                    End Select
                End If

                Return True
            End If

            ' Reached when no product needed recalculation; nothing is flagged and no later orders
            ' are touched.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Check if there is a purchase order with earlier receipt date which has the costs not updated for the same product</summary>
    ''' <history>
    ''' Created 12 9 2021 - 63694
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Private Shared Function DoesEarlierNotUpdatedRecordExist(lProductID As Long, lExceptPurchaseOrderID As Long, dteReceiptDate As Date, typConnection As IConnectionVars) As Boolean
        ' Returns True when at least one matching order is found. A query error is reported and
        ' returns False, so the caller then treats the cost as no longer provisional.
        Try
            Dim sSQL As String = ""
            ' TOP 1 is enough because only existence matters. The match needs an order line for
            ' the product, CostsNotUpdated = Yes, the Receipted status and a receipt date on or
            ' before the given date.
            sSQL = "SELECT TOP 1 PurchaseOrder.ID FROM PurchaseOrderLine INNER JOIN PurchaseOrder ON PurchaseOrder.ID = PurchaseOrderLine.PurchaseOrderID "
            sSQL &= " WHERE PurchaseOrderLine.ProductID = " & CStr(lProductID)
            sSQL &= " AND PurchaseOrder.CostsNotUpdated = " & CStr(YesNoType.Yes)
            sSQL &= " AND PurchaseOrder.StatusID = " & CStr(clsParamVar.GetID(typConnection, "PURCHASE_ORDER_STATUS", ePurchaseOrderStatus.Receipted, ReturnTypes.NumField1, False))
            sSQL &= " AND PurchaseOrder.ReceiptDate <= " & typConnection.dbcConnector.Date2SQL(dteReceiptDate)
            Dim dtsEarlier As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The dataset being non-empty (False from DatasetIsEmpty) means an earlier order with
            ' costs not updated exists.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsEarlier)
                Case TrueFalseErrorType.ErrorPresent
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region " CANCELING COSTUPDATES "

    ''' <summary>Cancels the cost update by setting its status and saving it</summary>
    ''' <history>
    ''' Updated 7 October 2022 - 71271
    ''' </history>
    Public Shared Function CancelPurchaseOrderCostUpdate(lPurchaseOrderCostUpdateID As Long, typConnection As IConnectionVars) As Boolean
        Try
            Dim typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate
            Const cModuleName As String = "clsPurchaseOrderCostUpdate"
            Dim sMessage As String = ""

            ' The record is reloaded from the database, so the status check and save use stored
            ' values, not whatever the caller holds.
            typPurchaseOrderCostUpdate = GetPurchaseOrderCostUpdate(lPurchaseOrderCostUpdateID, typConnection)
            ' Only an update still in the Entered status can be cancelled; any other status shows
            ' a message with its update number.
            If typPurchaseOrderCostUpdate.StatusID <> clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Entered, ReturnTypes.NumField1, False) Then
                typConnection.chlHandler.MLMsg_Handler(cModuleName & "_1", MsgBoxStyle.Exclamation, typPurchaseOrderCostUpdate.UpdateNo)
                Return False
            End If

            ' Any result other than False from the lock check, whether locked or an error, blocks
            ' the cancel and shows the lock message.
            If clsRecordLock.CheckLock(clsParamVar.GetID(typConnection, "RECORD_LOCK_TYPE", eRecordLockType.PurchaseOrderCostUpdate, ReturnTypes.NumField1, False), lPurchaseOrderCostUpdateID, False, typConnection, sMessage) <> TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, sMessage)
                Return False
            End If

            ' Cancelled is not Updated, so the save below re-saves the header and child charges
            ' without recalculating any cost.
            typPurchaseOrderCostUpdate.StatusID = clsParamVar.GetID(typConnection, "PURCHASE_COST_UPDATE_STATUS", ePurchaseOrderCostUpdateStatus.Cancelled, ReturnTypes.NumField1, False)
            ' Saving goes through the normal update path, which opens, commits or rolls back its
            ' own transaction.
            Return UpdatePurchaseOrderCostUpdate(typPurchaseOrderCostUpdate, typConnection, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

#End Region

#Region " INSERT AND UPDATE SQL STRINGS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Returns the insert SQL for the object</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_PurchaseOrderCostUpdate(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, ByVal typConnection As IConnectionVars) As String
        ' Returns an empty string only if building fails before the first assignment. The
        ' statement is only valid after the @UpdateNo declaration written by
        ' InsertPurchaseOrderCostUpdate.
        GetSQL_Insert_PurchaseOrderCostUpdate = ""

        Try
            With typPurchaseOrderCostUpdate
                GetSQL_Insert_PurchaseOrderCostUpdate = " INSERT INTO [PurchaseOrderCostUpdate] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= " ( "
                GetSQL_Insert_PurchaseOrderCostUpdate &= "  [UpdateNo] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", [CreatedByID] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", [DateEntered] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", [LastUserID] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", [LastUpdated] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", [StatusID] "
                GetSQL_Insert_PurchaseOrderCostUpdate &= " ) "
                GetSQL_Insert_PurchaseOrderCostUpdate &= " VALUES "
                GetSQL_Insert_PurchaseOrderCostUpdate &= " ( "
                ' UpdateNo comes from the batch variable rather than from the entity, so any
                ' number already on the entity is ignored.
                GetSQL_Insert_PurchaseOrderCostUpdate &= "  @UpdateNo"
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", " & CStr(.CreatedByID)
                ' DateEntered and LastUpdated both take the server clock, so the entity's own
                ' dates are not used on insert.
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", getdate() "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", " & CStr(.LastUserID)
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", getdate() "
                GetSQL_Insert_PurchaseOrderCostUpdate &= ", " & CStr(.StatusID)
                GetSQL_Insert_PurchaseOrderCostUpdate &= " ) "
            End With

        Catch ex As Exception
            ' On error the statement becomes a call to the LogCriticalError procedure with this
            ' method's name, so the caller still executes a statement that records the failure.
            GetSQL_Insert_PurchaseOrderCostUpdate = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>Returns the update SQL for the object</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_PurchaseOrderCostUpdate(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, ByVal typConnection As IConnectionVars) As String
        ' Every column is rewritten from the entity, so the caller must pass a fully loaded record
        ' or stored values are overwritten with defaults.
        GetSQL_Update_PurchaseOrderCostUpdate = ""

        Try
            With typPurchaseOrderCostUpdate
                GetSQL_Update_PurchaseOrderCostUpdate = " UPDATE [PurchaseOrderCostUpdate] "
                GetSQL_Update_PurchaseOrderCostUpdate &= " SET "
                ' Text values go through Str2SQL and dates through Date2SQL; numeric IDs are
                ' written with CStr.
                GetSQL_Update_PurchaseOrderCostUpdate &= "  [UpdateNo] = " & typConnection.dbcConnector.Str2SQL(.UpdateNo)
                GetSQL_Update_PurchaseOrderCostUpdate &= ", [CreatedByID] = " & CStr(.CreatedByID)
                ' DateEntered keeps the entity's value, while LastUpdated is always reset to the
                ' server clock.
                GetSQL_Update_PurchaseOrderCostUpdate &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                GetSQL_Update_PurchaseOrderCostUpdate &= ", [LastUserID] = " & CStr(.LastUserID)
                GetSQL_Update_PurchaseOrderCostUpdate &= ", [LastUpdated] = getdate() "
                GetSQL_Update_PurchaseOrderCostUpdate &= ", [StatusID] = " & CStr(.StatusID)
                GetSQL_Update_PurchaseOrderCostUpdate &= " WHERE "
                GetSQL_Update_PurchaseOrderCostUpdate &= " [ID] "
                GetSQL_Update_PurchaseOrderCostUpdate &= " = "
                GetSQL_Update_PurchaseOrderCostUpdate &= CStr(.ID)
            End With

        Catch ex As Exception
            GetSQL_Update_PurchaseOrderCostUpdate = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " DELETE SQL "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Delete the object using delete SQL from existing class</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_PurchaseOrderCostUpdate(ByVal typPurchaseOrderCostUpdate As cls_PurchaseOrderCostUpdate, ByVal typConnection As IConnectionVars) As String
        ' Builds the delete statement only; executing it and handling transactions is left to the
        ' caller.
        GetSQL_Delete_PurchaseOrderCostUpdate = ""

        Try
            GetSQL_Delete_PurchaseOrderCostUpdate = " DELETE [PurchaseOrderCostUpdate] "
            GetSQL_Delete_PurchaseOrderCostUpdate &= " WHERE "
            ' The numeric ID is concatenated directly into the WHERE clause.
            GetSQL_Delete_PurchaseOrderCostUpdate &= " [ID] = " & typPurchaseOrderCostUpdate.ID

        Catch ex As Exception
            GetSQL_Delete_PurchaseOrderCostUpdate = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " SELECT SQL "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Get the data for the given criteria from existing class</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_PurchaseOrderCostUpdate(ByVal typConnection As IConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended exactly as given, so it must include its own WHERE or ORDER BY
        ' keyword; an empty condition selects every row.
        GetSQL_PurchaseOrderCostUpdate = ""

        Try
            'SELECT section of the SQL
            GetSQL_PurchaseOrderCostUpdate = " SELECT "
            GetSQL_PurchaseOrderCostUpdate &= "  [ID] "
            GetSQL_PurchaseOrderCostUpdate &= ", [UpdateNo] "
            GetSQL_PurchaseOrderCostUpdate &= ", [CreatedByID] "
            GetSQL_PurchaseOrderCostUpdate &= ", [DateEntered] "
            GetSQL_PurchaseOrderCostUpdate &= ", [LastUserID] "
            GetSQL_PurchaseOrderCostUpdate &= ", [LastUpdated] "
            GetSQL_PurchaseOrderCostUpdate &= ", [StatusID] "
            GetSQL_PurchaseOrderCostUpdate &= " FROM [PurchaseOrderCostUpdate] "
            ' The column list matches what Populate_PurchaseOrderCostUpdate reads, so both must
            ' change together.
            GetSQL_PurchaseOrderCostUpdate &= sCondition

        Catch ex As Exception
            GetSQL_PurchaseOrderCostUpdate = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populate the object with a filled Entity
    ''' </summary>
    ''' <param name="lPurchaseOrderCostUpdateID">The ID of the Entity to be populated</param>
    ''' <returns>
    ''' Success, the populated Entity is returned
    ''' Failure, the Entity is returned empty 
    ''' </returns>
    ''' <history>
    ''' Created 11 December 2009
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetPurchaseOrderCostUpdate(ByVal lPurchaseOrderCostUpdateID As Long, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderCostUpdate
        GetPurchaseOrderCostUpdate = New cls_PurchaseOrderCostUpdate

        Try
            ' Delegates to the string overload with an ID filter; an ID with no row gives a blank
            ' entity.
            GetPurchaseOrderCostUpdate = GetPurchaseOrderCostUpdate(" WHERE [ID] = " & CStr(lPurchaseOrderCostUpdateID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populate the object with a filled Entity
    ''' </summary>
    ''' <param name="sSearchClause">The condition for the search</param>
    ''' <returns>
    ''' Success, the populated Entity is returned
    ''' Failure, the Entity is returned empty 
    ''' </returns>
    ''' <history>
    ''' Created 11 December 2009
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetPurchaseOrderCostUpdate(ByVal sSearchClause As String, ByVal typConnection As IConnectionVars) As cls_PurchaseOrderCostUpdate
        GetPurchaseOrderCostUpdate = New cls_PurchaseOrderCostUpdate

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_PurchaseOrderCostUpdate(typConnection, sSearchClause)

            ' Only the first row of the result is populated, so a clause matching several records
            ' returns just the first one.
            GetPurchaseOrderCostUpdate = Populate_PurchaseOrderCostUpdate(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region " UTILITY FUNCTIONS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>Returns true(False) if record with code(Not) exists</summary>
    ''' <history>
    ''' </history>
    ''' -----------------------------------------------------------------------------
    Public Shared Function IsExist_PurchaseOrderCostUpdate(ByVal sCode As String, ByVal typConnection As IConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        ' Checks whether the update number is already used by any record other than lExceptID. The
        ' default of 0 excludes nothing real, so every matching row counts.
        IsExist_PurchaseOrderCostUpdate = False

        Try
            Dim sSQL As String = ""

            'Prepare SQL select String
            sSQL = GetSQL_PurchaseOrderCostUpdate(typConnection, " WHERE [UpdateNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            ' Text is quoted through Str2SQL, while the excluded ID is concatenated as a number.
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A query error is reported and returns False, the same result as not found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.ErrorPresent
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return IsExist_PurchaseOrderCostUpdate

    End Function

#End Region

    ''' <summary>
    ''' Instance method required by the lookup interface. It searches the PurchaseOrderCostUpdate
    ''' table, using UpdateNo for both the code and the description.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            ' Results come back through the ByRef ID, code and description arguments; an exception
            ' is reported and returns False.
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "PurchaseOrderCostUpdate", "UpdateNo", "UpdateNo", False, "", chlHandler)
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

End Class
