' Applies a document minimum charge to a consignment, and checks each consignment line against the
' commodity's maximum weight and dimensions. SetConsignmenMinimumCharges reads and updates the
' shared _typCalc totals and rewrites the consignment's extra charge lines, including the fuel
' levy line. CheckMaxDimensionsAndWeight looks up commodity parameters for each line and can fall
' back to a parent commodity. When a limit is exceeded, it either fails the line or clears its
' CommodityID, saving the old value in _OrigCommodityID. RevertCommodity restores those cleared
' IDs. SetMessage builds the text for each limit message.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports ManageParameters

Partial Public Class clsTransportPricing_GeneralFreight

    Implements IConsignmentPricingInterface


    ''' <summary>
    ''' Works out how far the chosen running total falls short of _typCalc.decDocumentMinimum. The
    ''' shortfall is reduced by extra charges that count toward the minimum, then either added to
    ''' one consignment line or, in ExtraCharge mode, charged through the fuel levy extra charge
    ''' line. Exceptions are passed to the connection's error handler and are not rethrown, so the
    ''' consignment can be left partly updated.
    ''' </summary>
    Private Sub SetConsignmenMinimumCharges(ByRef typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String)

        Try
            Dim intSelectedIndex As Integer = -1
            Dim decAddedCharge As Decimal = 0
            Dim decTotal As Decimal = 0
            Dim sAddedInfo As String = String.Empty

            With _typCalc
                ' eMinAppliesTo chooses which total is compared with the minimum. For example,
                ' with a minimum of 100 and TotalWeightPrice of 70 in Weight mode, the shortfall
                ' is 30. If the total already meets the minimum, decAddedCharge stays 0.
                Select Case .eMinAppliesTo
                    Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                        If _typCalc.TotalWeightPrice < .decDocumentMinimum Then
                            decAddedCharge = .decDocumentMinimum - .TotalWeightPrice
                        End If
                    Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.Product
                        If _typCalc.TotalCommodityPrice < .decDocumentMinimum Then
                            decAddedCharge = .decDocumentMinimum - .TotalCommodityPrice
                        End If
                    Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.Pallet
                        If _typCalc.TotalPalletCharges < .decDocumentMinimum Then
                            decAddedCharge = .decDocumentMinimum - .TotalPalletCharges
                        End If
                    Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.ExtraCharge
                        clsCommonFunctions.DebugWriteline("later", , )
                        ' In ExtraCharge mode the whole consignment SubTotal is compared with the
                        ' minimum, not one of the _typCalc component totals.
                        If typConsignment.SubTotal < .decDocumentMinimum Then
                            decAddedCharge = .decDocumentMinimum - typConsignment.SubTotal
                        End If
                End Select

                ' Extra charges are only examined when there is a shortfall, so decTotal and
                ' sAddedInfo stay empty when the minimum is already met.
                If decAddedCharge > 0 Then
                    Dim coll As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                    For Each extra In coll
                        ' Each extra charge line's definition comes from the extra charge cache,
                        ' keyed by a filter string built from the line's ChargeID.
                        Dim chg As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("ID = " & extra.ChargeID, _typConnection)

                        ' Fuel levy lines, parent or child code, never reduce the shortfall. Only
                        ' other charges marked ApplyToMinimum do.
                        Select Case clsPricingCode.GetPricingCodeInternalEnum(_typConnection, chg.PricingCodePID)
                            Case enumInternalPricingCode.FUEL_LEVY_PRICING_CODE
                                If typConsignment.IsConsolidatedChild = YesNoType.No Then
                                End If

                            Case enumInternalPricingCode.FUEL_LEVY_PRICING_CHILD_CODE
                                If typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                                End If

                            Case Else
                                If chg.ApplyToMinimum = YesNoType.Yes Then
                                    ' Each qualifying charge reduces the shortfall by its total,
                                    ' so the shortfall can reach zero or go negative. For example,
                                    ' a shortfall of 30 with a qualifying charge of 10 leaves 20.
                                    ' decTotal keeps the sum of these charges for the fuel levy
                                    ' comparison later on.
                                    decAddedCharge -= extra.Total
                                    decTotal += extra.Total
                                    If extra.Total > 0 Then
                                        ' Builds a bracketed list of the charges that were
                                        ' counted, such as " (including Desc1 amount, Desc2
                                        ' amount) ". Charges with a zero or negative total are
                                        ' counted toward the minimum but not listed.
                                        If sAddedInfo = String.Empty Then sAddedInfo = " (including" Else sAddedInfo &= ", "
                                        sAddedInfo &= String.Format(" {0} {1}", extra.Description, FormCurrency(extra.Total))
                                    End If
                                End If

                        End Select
                    Next

                    If sAddedInfo <> "" Then
                        sAddedInfo &= ") "
                    End If

                End If

                ' The recorded shortfall is net of qualifying extra charges and can be zero or
                ' negative. The adjustments below only act when it is positive.
                .decAmountAddedToAchieveMinimum = decAddedCharge

                ' The shortfall is added to a single line only when the minimum is applied to the
                ' whole consignment, a minimum is set, and iMinAtLine is a valid index into
                ' ConsignmentLines.
                If _typCalc.bApplyMinToWhole = True AndAlso _typCalc.decDocumentMinimum > 0 AndAlso _typCalc.iMinAtLine < typConsignment.ConsignmentLines.Count AndAlso _typCalc.iMinAtLine > -1 AndAlso decAddedCharge > 0 Then

                    Dim typLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(.iMinAtLine)

                    Dim sNewComment As String = String.Format("Added {0} to achieve the Minimum fee {1} {2}", FormCurrency(decAddedCharge), FormCurrency(_typCalc.decDocumentMinimum), sAddedInfo)
                    typLine.CalcDescription.AppendLine(sNewComment)

                    ' When the consignment subtotal is overridden, the target line's total is set
                    ' to 0 instead of being increased.
                    If typConsignment.OverrideSubTotal = YesNoType.Yes Then
                        typLine.LineTotal = 0
                    Else
                        typLine.LineTotal += decAddedCharge
                    End If

                    ' The same amount is added to the matching running total, so the total that
                    ' was compared now equals the minimum. For example, 70 plus 20 gives 90, and
                    ' with the 10 charge that makes 100. ExtraCharge mode has no component total
                    ' to raise.
                    Select Case _typCalc.eMinAppliesTo
                        Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                            .TotalWeightPrice += decAddedCharge

                        Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.Product
                            .TotalCommodityPrice += decAddedCharge

                        Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.Pallet
                            .TotalPalletCharges += decAddedCharge

                        Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.ExtraCharge
                            clsCommonFunctions.DebugWriteline("Should never get here", , )

                    End Select
                End If

                ' The fuel levy adjustment below only runs in ExtraCharge mode and whenever a
                ' minimum is set, even if the minimum is already met.
                If .decDocumentMinimum > 0 Then

                    Select Case _typCalc.eMinAppliesTo
                        Case cls_TMSPricingCalculationVariables.enumMinAppliesTo.ExtraCharge
                            Dim coll As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                            ' Looks for the fuel levy line that matches this consignment's role:
                            ' the parent code for a normal consignment and the child code for a
                            ' consolidated child. If several lines match, the last one found is
                            ' used.
                            For Each extra In coll
                                Dim chg As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("ID = " & extra.ChargeID, _typConnection)

                                Select Case clsPricingCode.GetPricingCodeInternalEnum(_typConnection, chg.PricingCodePID)
                                    Case enumInternalPricingCode.FUEL_LEVY_PRICING_CODE
                                        If typConsignment.IsConsolidatedChild = YesNoType.No Then
                                            intSelectedIndex = coll.IndexOf(extra)
                                        End If

                                    Case enumInternalPricingCode.FUEL_LEVY_PRICING_CHILD_CODE
                                        If typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                                            intSelectedIndex = coll.IndexOf(extra)
                                        End If
                                End Select
                            Next

                            If intSelectedIndex > -1 Then
                                With typConsignment.ExtraChargeLines(intSelectedIndex)
                                    ' A fuel levy line that is not overridden is first reset to
                                    ' one unit at its own rate.
                                    If .Override = YesNoType.No Then
                                        .Quantity = 1
                                        .Total = .Quantity * .Rate
                                    End If
                                    ' Compares SubTotal plus the qualifying extra charges with the
                                    ' fuel levy line's FixedAmount. If that sum is lower, the line
                                    ' is set to the difference. For example, a SubTotal of 80,
                                    ' qualifying charges of 15 and a FixedAmount of 120 give a
                                    ' line total of 25.
                                    If Convert.ToDouble(typConsignment.SubTotal + decTotal) < .FixedAmount Then

                                        Dim decFixed As Double = .FixedAmount - Convert.ToDouble(typConsignment.SubTotal + decTotal)
                                        .Quantity = 1
                                        .Rate = decFixed
                                        .Total = decFixed

                                        typConsignment.ExtraChargeCalcDescription.AppendLine(
                                                                                             String.Format(
                                                                                             "Adding {0} to the Subtotal of {1}{2} to achieve Consignment minimum of {3}",
                                                                                             FormCurrency(decFixed),
                                                                                             FormCurrency(typConsignment.SubTotal + decTotal),
                                                                                             sAddedInfo,
                                                                                             FormCurrency(.FixedAmount)
                                                         ))

                                    Else
                                        ' When the fixed amount is already reached, a fuel levy
                                        ' line that is not overridden is zeroed and given ChargeID
                                        ' 0, so the filter below removes it.
                                        typConsignment.ExtraChargeCalcDescription.AppendLine("(Consignment minimum of " & FormCurrency(.FixedAmount) & " exceeded)")
                                        If .Override = YesNoType.No Then
                                            .Quantity = 0
                                            .Total = 0
                                            .ChargeID = 0
                                        End If
                                    End If

                                End With
                            End If

                            Dim extraColl As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                            ' Rebuilds ExtraChargeLines with only the lines whose ChargeID is
                            ' greater than 0. This drops the zeroed fuel levy line and any other
                            ' line with no ChargeID.
                            Dim filtered As List(Of cls_TMS_ConsignmentExtraCharges) = extraColl.Where(Function(x) x.ChargeID > 0).ToList
                            typConsignment.ExtraChargeLines = filtered.ToArray
                    End Select

                End If

            End With

        Catch ex As Exception
            ' Errors are reported by method name through the connection's handler and then
            ' swallowed.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs three checks: a per-line check of weight per unit and of each dimension, a
    ''' whole-consignment average weight check, and a per-commodity average weight check. Lines that
    ''' fail either lose their CommodityID (saved in _OrigCommodityID) or, when exceeding limits
    ''' causes an exception, are zero-priced and the consignment may be held. The consignment flag
    ''' is reset first, so it only reflects this run.
    ''' </summary>
    Private Sub CheckMaxDimensionsAndWeight(ByRef typConsignment As cls_TMS_Consignment)
        Try
            ' decMaxAboveMax keeps the largest NumField5 maximum weight seen on any line's
            ' commodity or parent commodity. The consignment-wide average check compares against
            ' it.
            Dim decMaxAboveMax As Decimal
            Dim decTotalWeight As Decimal
            Dim decTotalUnitQty As Decimal
            Dim sMessage As String = ""
            Dim collCommodities As New Dictionary(Of Long, Decimal), collUnitQty As New Dictionary(Of Long, Decimal)
            Dim bCheckMaxPerUnit As Boolean
            Dim bUseMaxTotalWeight As Boolean
            Dim bCubicOnly As Boolean = False

            Dim typDefaults As New clsDefaultValueVar(_typConnection, "CONSIGNMENT")

            ' Whether the weight check is aggregated depends on the overall pricing method.
            ' Per-count and per-unit weight methods group weight by commodity, and the weight
            ' range and cubic methods average over the whole consignment. In both cases the
            ' per-line weight check is skipped.
            If _typPricingDefaultVar.GetValue_DefaultValue("USE_OVERALL_METHOD_IN_COMMODITY_MAX") = clsYesNoVar.Yes(_typConnection) Then
                Select Case _eOverallMethod
                    Case enumConOverallPricingMethod.BY_WEIGHT_PER_COUNT, enumConOverallPricingMethod.BY_WEIGHT_PER_UNIT
                        bCheckMaxPerUnit = True
                    Case _
                        enumConOverallPricingMethod.BY_WEIGHT_RANGE, enumConOverallPricingMethod.BY_CUBIC_RANGE,
                        enumConOverallPricingMethod.BY_CUBIC_BY_MAX_WEIGHT_COUNT
                        bUseMaxTotalWeight = True
                End Select
            End If

            ' When the oversize surcharge default is Yes, an exceeded limit only sets the
            ' consignment flag. The commodity is kept and no message is added to the consignment
            ' description.
            If typDefaults.GetValue_DefaultValue("SURCHARGE_FOR_OVERSIZE_COMMODITY") = clsYesNoVar.Yes(_typConnection) Then
                bCubicOnly = True
            End If

            ' With this client preference, the surcharge limits in NumField11 to NumField14
            ' replace the standard limits in NumField5 to NumField8 for the line's own commodity.
            ' Parent commodities still use the standard fields.
            Dim bUseCharges As Boolean = (clsClientPreferences.GetClientPrefDefaultID("USE_COMMODITY_OD_CHARGING_FIELDS", _typConnection) = clsYesNoVar.Yes(_typConnection))

            typConsignment.DimensionsExceededFlag = YesNoType.No
            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines

                sMessage = ""
                ' The line flag is reset for each line, so a line that passes is cleared from an
                ' earlier run.
                typLine._DimensionsExceeded = YesNoType.No
                'get the volume of allowed dimensions

                Dim dimensions As New List(Of cls_Dimension) From {
                    New cls_Dimension With {.Description = "length", .Value = typLine.Length},
                    New cls_Dimension With {.Description = "width", .Value = typLine.Width},
                    New cls_Dimension With {.Description = "height", .Value = typLine.Height}
                }
                Dim typCommodity As cls_Param = clsParamVar.GetClass(_typConnection, "COMMODITY", typLine.CommodityID, False)
                Dim decMaxWeight As Decimal = typCommodity.NumField5
                Dim maxDimensions As List(Of Integer) = New List(Of Integer)({typCommodity.NumField6, typCommodity.NumField7, typCommodity.NumField8})  '6, 7 and 8 are actually x, y and z.

                If bUseCharges Then
                    decMaxWeight = typCommodity.NumField11
                    maxDimensions = New List(Of Integer)({typCommodity.NumField12, typCommodity.NumField13, typCommodity.NumField14})   '12, 13, 14 are actually x_Surcharge, y_Surcharge and z_Surcharge
                End If

                ' Items is used as the unit count when UnitQty is 0. For commodities charged by
                ' spaces, PalletSpaces is used instead when the matching pricing default is set.
                Dim unitQty As Decimal = typLine.UnitQty
                If unitQty = 0 Then unitQty = typLine.Items
                Dim lItemLyingDown As Long = typDefaults.GetValue_DefaultValue("ENABLE_ITEM_LYING_DOWN")
                ' Sorting both lists largest-first compares the largest line dimension with the
                ' largest allowed one. For example, a line of 120 x 80 x 200 against limits of 100
                ' x 150 x 220 fails on length unsorted, but passes sorted, as 200/120/80 against
                ' 220/150/100.
                If lItemLyingDown = clsYesNoVar.Yes(_typConnection) Then 'if Item lying down allowed we orderes the maxdimensions and the line-Dimensions in reverse order so that the bigger items can lay down. The comparison can be done one-on-one then. 
                    dimensions = dimensions.OrderByDescending(Function(x) x.Value).ToList()
                    maxDimensions = maxDimensions.OrderByDescending(Function(x) x).ToList()
                End If

                If _typPricingDefaultVar.GetValue_DefaultValue("USE_MAX_WEIGHT_BY_CHARGE_UOM") = clsYesNoVar.Yes(_typConnection) AndAlso
                   typCommodity.NumField1 = clsParamVar.GetID(_typConnection, "COMMODITY_CHARGE_METHOD", eCommodityChargeMethodType.Spaces, ReturnTypes.NumField1, False) Then

                    unitQty = typLine.PalletSpaces

                End If

                'checks each commodity on each line and puts dimensions into a variable. This is then compared to variable showing numbers allowed. Also checks for pallet space, allowed weight
                If Not bCheckMaxPerUnit AndAlso Not bUseMaxTotalWeight AndAlso
                   decMaxWeight <> 0 AndAlso typLine.Weight <> 0 AndAlso
                   unitQty <> 0 AndAlso
                   gcmlFunction.RoundNumber(typLine.Weight / unitQty, 0) > decMaxWeight Then

                    ' Weight per unit is rounded to a whole number before it is compared. For
                    ' example, 1050 over 2 units gives 525, which exceeds a maximum of 500. A zero
                    ' maximum, weight or unit count skips the check.
                    sMessage = SetMessage("Weight", typCommodity.Code, typLine.LineNumber, "weight", decMaxWeight)

                ElseIf maxDimensions(0) <> 0 And dimensions(0).Value > maxDimensions(0) Then
                    ' A limit of 0 means no limit for that dimension. Only the first check that
                    ' fails in this chain produces the message.
                    sMessage = SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, dimensions(0).Description, maxDimensions(0))
                ElseIf maxDimensions(1) <> 0 And dimensions(1).Value > maxDimensions(1) Then
                    sMessage = SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, dimensions(1).Description, maxDimensions(1))
                ElseIf maxDimensions(2) <> 0 And dimensions(2).Value > maxDimensions(2) Then
                    sMessage = SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, dimensions(2).Description, maxDimensions(2))
                End If

                'need this calc at end of first check just incase it doesn't do second calc
                If typCommodity.NumField5 > decMaxAboveMax Then
                    ' This uses NumField5 even when the surcharge fields supplied decMaxWeight.
                    decMaxAboveMax = typCommodity.NumField5
                End If

                'then if its a child-parent commodity which overrides the weight and uses the parents weight, use parent commodity to check weight
                If sMessage = "" And typCommodity.NumField3 <> 0 Then
                    ' When the line's own commodity passes and has a parent, the checks are
                    ' repeated against the parent's standard limits. From here on, typCommodity
                    ' refers to the parent, so any message and the replaced description use the
                    ' parent's code.
                    typCommodity = clsParam.GetParam(typCommodity.NumField3, "COMMODITY", _typConnection.chlHandler)
                    decMaxWeight = typCommodity.NumField5

                    'This code excecute if bUseMaxTotalWeight was not hit in most cases - so the amount is still the amount from the child commodity if not overwritten.
                    'But in case bUseMaxTotalWeight was hit, then the max dimensions shoul also be set from the child commodity.
                    If typCommodity.NumField5 > decMaxAboveMax Then
                        decMaxAboveMax = typCommodity.NumField5
                    End If

                    ' Only the parent's limits are re-sorted, because the line's dimensions were
                    ' already sorted above when items may lie down.
                    maxDimensions = New List(Of Integer)({typCommodity.NumField6, typCommodity.NumField7, typCommodity.NumField8})
                    If lItemLyingDown = clsYesNoVar.Yes(_typConnection) Then 'if Item lying down allowed we orderes the maxdimensions and the line-Dimensions in reverse order so that the bigger items can lay down. The comparison can be done one-on-one then. 
                        maxDimensions = maxDimensions.OrderByDescending(Function(x) x).ToList()
                    End If

                    If Not bCheckMaxPerUnit AndAlso Not bUseMaxTotalWeight AndAlso (decMaxWeight <> 0 AndAlso unitQty <> 0 AndAlso gcmlFunction.RoundNumber(typLine.Weight / unitQty, 2) > decMaxWeight) Then
                        sMessage = SetMessage("Weight", typCommodity.Code, typLine.LineNumber, "weight", decMaxWeight)
                    ElseIf maxDimensions(0) <> 0 And dimensions(0).Value > maxDimensions(0) Then
                        sMessage = SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, dimensions(0).Description, maxDimensions(0))
                    ElseIf maxDimensions(1) <> 0 And dimensions(1).Value > maxDimensions(1) Then
                        sMessage = SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, dimensions(1).Description, maxDimensions(1))
                    ElseIf maxDimensions(2) <> 0 And dimensions(2).Value > maxDimensions(2) Then
                        sMessage = SetMessage("Cubic", typCommodity.Code, typLine.LineNumber, dimensions(2).Description, maxDimensions(2))
                    End If

                End If

                ' What happens to a failing line depends on the settings. Exception mode fails and
                ' zero-prices the line. Surcharge mode only flags the consignment. Otherwise the
                ' commodity is cleared, so commodity-based pricing is not used for the line.
                If sMessage <> "" Then
                    If _bExceedDimensionsCausesException Then
                        typLine._DimensionsExceeded = YesNoType.Yes
                        typLine.LineTotal = 0
                        typLine.PricedOK = 0
                        Dim sNewDesc As String = FormQty(unitQty).ToString & " of " & typCommodity.Code
                        typLine.CommodityDetailDesc.Clear()
                        typLine.CommodityDetailDesc.Append(sNewDesc)
                        typLine.CalcDescription.Clear()
                        ' The line's calculation description is replaced with the message, not
                        ' appended to it.
                        typLine.CalcDescription.Append(sMessage)

                        'items are now consolidated, so the consignment itself is not flagged here. If any lines PricedOK is zero, then the parent consignment will also be flagged.
                        If typConsignment.OverrideSubTotal <> YesNoType.Yes And typConsignment._ChargeOverrideSubtotal <> YesNoType.Yes Then

                            ' The consignment is only marked unpriced and flagged when neither
                            ' subtotal override is set.
                            typConsignment.PricedOK = 0
                            typConsignment.DimensionsExceededFlag = YesNoType.Yes

                            If Not typConsignment.IsQuote Then
                                ' For a real consignment, not a quote, in the imported, rate
                                ' request or held status, the status is set to held and an
                                ' exceed-max-dimensions import exception carrying the message is
                                ' recorded.
                                Select Case clsConsignmentStatusVar.GetEnumValue(typConsignment.PhysicalStatusID, _typConnection)
                                    Case eConsignOperStatus.IMPORTED, eConsignOperStatus.RATE_REQUEST, eConsignOperStatus.HELD
                                        typConsignment.PhysicalStatusID = Val(clsConsignmentStatusVar.GetValue(eConsignOperStatus.HELD, ReturnTypes.ID, _typConnection))

                                        Dim typException As New cls_TMS_CNImportExceptions
                                        With typException
                                            .LogWhen = Now
                                            .ErrorMessage = sMessage
                                            .ConsignmentImportExceptionTypeID = clsParamVar.GetNumericValue(_typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ReturnTypes.Code, "EXCEED_MAX_DIMENSIONS_EXCEPTION", ReturnTypes.ID, False, False)
                                        End With
                                        typConsignment.ConsignmentExceptions.Add(typException)

                                    Case Else
                                        'do nothing
                                End Select
                            End If
                        End If

                    ElseIf bCubicOnly Then
                        typConsignment.DimensionsExceededFlag = YesNoType.Yes
                    Else
                        typConsignment.DimensionsExceededFlag = YesNoType.Yes
                        ' The original ID is kept so RevertCommodity can restore it. A CommodityID
                        ' of 0 also leaves this line out of the per-commodity grouping below.
                        typLine._OrigCommodityID = typLine.CommodityID
                        typLine.CommodityID = 0
                    End If

                    If Not bCubicOnly Then
                        typConsignment.ConsignmentCalcDescription.AppendLine(sMessage)
                    End If

                End If


                'add the total number and weight for commodities on this consignment.
                If bUseMaxTotalWeight Then 'if needed, we add the unit weight of each commodity to the total consignment weight. If bCubicOnly is true, then the dimensions are ignored and set dimensions are bypassed.
                    ' Every line's units and weight are summed for the consignment-wide average,
                    ' including lines whose commodity has just been cleared.
                    decTotalUnitQty += unitQty
                    decTotalWeight += typLine.Weight
                End If

                'if parameter is set then store the total unit weights for each included commodity line to check the total unit weight against max weight after going through all lines.
                If bCheckMaxPerUnit AndAlso typLine.CommodityID > 0 Then
                    ' Weight and units are grouped by CommodityID. Both dictionaries get a key
                    ' when a commodity is first seen, so they always hold the same keys.
                    If Not collUnitQty.ContainsKey(typLine.CommodityID) Then
                        collUnitQty.Add(typLine.CommodityID, 0)
                        collCommodities.Add(typLine.CommodityID, 0)
                    End If
                    'collect the total weight and Number of Unit quanitites for each commodity of the same commodity type
                    collCommodities(typLine.CommodityID) += typLine.Weight
                    collUnitQty(typLine.CommodityID) += unitQty
                End If

            Next

            'part 2 perform: test of consignment total
            If bUseMaxTotalWeight AndAlso decTotalUnitQty <> 0 AndAlso gcmlFunction.RoundNumber(decTotalWeight / decTotalUnitQty, 0) > decMaxAboveMax Then
                ' The rounded average weight per unit over the whole consignment is compared with
                ' the largest maximum seen. For example, 600 plus 400 over 2 units gives 500,
                ' which exceeds 450. On failure, every line with a commodity has it cleared.
                sMessage = _typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_8", {gcmlFunction.RoundNumber(decTotalWeight / decTotalUnitQty, 0), Convert.ToDouble(decMaxAboveMax)})

                For Each typCommLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    If typCommLine.CommodityID > 0 Then
                        typCommLine._OrigCommodityID = typCommLine.CommodityID
                        typCommLine.CommodityID = 0
                    End If
                Next
                typConsignment.ConsignmentCalcDescription.AppendLine(sMessage)
            End If

            'part 3 perform: individual test on collected unit quantity and total weight of same commodities.
            If bCheckMaxPerUnit Then
                ' Each commodity group is tested on its own rounded average weight per unit
                ' against its NumField5 maximum. A maximum of 0 skips the test, and groups with no
                ' units or no weight are skipped.
                For Each key In collUnitQty.Keys
                    sMessage = ""
                    Dim typCommodity As cls_Param = clsParam.GetParam(key, "COMMODITY", _typConnection.chlHandler)
                    If collUnitQty(key) > 0 AndAlso collCommodities(key) <> 0 Then
                        If gcmlFunction.RoundNumber(collCommodities(key) / collUnitQty(key), 0) > typCommodity.NumField5 AndAlso typCommodity.NumField5 <> 0 Then
                            sMessage = $"Commodity-based pricing for {typCommodity.Code} not used as Weight per unit of {gcmlFunction.RoundNumber(collCommodities(key) / collUnitQty(key), 0)} exceeds maximum of {CDec(typCommodity.NumField5).ToString} Kg per {typCommodity.Code}"

                        End If

                        'if message has not been set above and there is a parent then check the parent          
                        If sMessage = "" AndAlso typCommodity.NumField3 > 0 Then
                            ' If the commodity itself passes, its parent's maximum is tried next.
                            ' The message then names the parent's code.
                            typCommodity = clsParam.GetParam(typCommodity.NumField3, "COMMODITY", _typConnection.chlHandler)
                            If gcmlFunction.RoundNumber(collCommodities(key) / collUnitQty(key), 0) > typCommodity.NumField5 AndAlso typCommodity.NumField5 <> 0 Then
                                sMessage = $"Commodity-based pricing for {typCommodity.Code} not used as Weight per unit of {gcmlFunction.RoundNumber(collCommodities(key) / collUnitQty(key), 0)} exceeds maximum of {CDec(typCommodity.NumField5).ToString} Kg per {typCommodity.Code}"
                            End If
                        End If
                    End If

                    'then if error message, update line
                    If sMessage <> "" Then
                        ' A failing group clears the commodity on every line that carries it,
                        ' saving the ID for RevertCommodity.
                        typConsignment.ConsignmentCalcDescription.AppendLine(sMessage)
                        For Each line In typConsignment.ConsignmentLines
                            If line.CommodityID = key Then
                                line._OrigCommodityID = line.CommodityID
                                line.CommodityID = 0
                            End If
                        Next
                    End If

                Next
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the message for an exceeded limit. In exception mode the text says pricing failed.
    ''' Otherwise it says commodity-based pricing was not used, and weight limits are given in Kg
    ''' per commodity.
    ''' </summary>
    Private Function SetMessage(sPricingBase As String, sCommodity As String, sLineNumber As String, sEntity As String, decMaxAllowed As Decimal)
        If _bExceedDimensionsCausesException Then
            Return String.Format("Pricing for commodity {1} on line {2} failed as it exceeds maximum {3} of {4}", sPricingBase, sCommodity, sLineNumber, sEntity, decMaxAllowed.ToString)
        ElseIf sEntity.ToUpper = "WEIGHT" Then
            Return $"Commodity-based pricing for {sCommodity} on line {sLineNumber} not used as {sEntity} exceeds maximum of {decMaxAllowed.ToString} Kg per {sCommodity}"
        Else
            Return $"Commodity-based pricing for {sCommodity} on line {sLineNumber} not used as {sEntity} exceeds maximum of {decMaxAllowed.ToString}"
        End If
    End Function

    ''' <summary>
    ''' Restores CommodityID on lines whose commodity was cleared by the limit checks. Lines with no
    ''' saved original ID, or with a CommodityID already set, are left unchanged.
    ''' </summary>
    Private Sub RevertCommodity(ByRef typConsignment As cls_TMS_Consignment)
        Try
            For Each typLine In typConsignment.ConsignmentLines
                If typLine.CommodityID = 0 And typLine._OrigCommodityID <> 0 Then
                    typLine.CommodityID = typLine._OrigCommodityID
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
