' Prices every extra-charge line on a transport consignment and writes a readable calculation
' trail for each one. The work runs in three passes. First the consignment lines are scanned to
' count pallet and non-pallet items and, unless the excess-weight multiplier setting is on, to
' total the pallet weight above the per-pallet threshold. Then each extra-charge line is matched
' to an internal pricing code, its search quantity is adjusted, and its quantity, rate and total
' are set by that code's rule. Last come the charges that depend on totals gathered in the loop:
' the onforwarding minimum top-up, the oversize-load percentage and a pallet-overhang charge that
' replaces everything else. The consignment's ExtraCharges and Total are then written and lines
' with ChargeID 0 are dropped.
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums

Partial Public Class clsTransportPricingCommon

    ''' <summary>
    ''' Returns True once every extra charge on typConsignment has been priced and described; any
    ''' exception goes to the connection's error handler and the result stays False, leaving the
    ''' consignment partly updated. lstAssocPrcCodes must hold the pricing codes linked to the
    ''' charges; their LastPricingSearch values are read and replaced here, so the list carries
    ''' search state from one charge line to the next. typCalc is also written, because an
    ''' onforwarding charge can raise its document minimum. In most branches lines whose Override is
    ''' Yes keep their entered rate and total, but those totals still count in the running
    ''' subtotals.
    ''' </summary>
    Public Shared Function CalcAndDescribeExtraCharges(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, typCalc As cls_TMSPricingCalculationVariables, typCommodityVar As clsCommodityVariables,
                                                       ByVal lstAssocPrcCodes As List(Of clsNewPricingCodeVariables), typSenderReceiverDefaults As cls_SenderReceiverDefault,
                                                       dicCubicConversionsPerLine As Dictionary(Of Long, Decimal), lstChargeableProduct As List(Of Long), ByRef sErrorMessage As String, eOverallMethod As enumConOverallPricingMethod,
                                                       sCubicUOM As String, typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' Set first so that any exception caught below leaves the result False; True is
            ' assigned only as the last step of the Try block.
            CalcAndDescribeExtraCharges = False
            ' Index of the extra-charge line coded OnforwardingMinimum, or -1 when there is none.
            ' It is priced after the loop because it tops up the onforwarding charges that are
            ' summed into dOnForwardingLevy during the loop.
            Dim iHandUnload As Integer = -1
            ' Index of the OversizeLoad line, kept for pricing after the loop because its amount
            ' is a percentage of the subtotal plus the fuel-levy-flagged charges, which are only
            ' complete once every other line is priced.
            Dim iOnForwardingIndex As Integer = -1
            ' Index of a PalletOverhang or PalletOverhangByWidth line. When it is set, that single
            ' charge replaces the subtotal and every other extra charge at the end of the method.
            Dim iOnForwardingLevyIdx As Integer = -1
            ' Running sum of line totals that becomes the consignment's ExtraCharges. Branches
            ' that end in Continue For, and the Onforwarding branch, add nothing to it.
            Dim dFuelLevySubTotal As Decimal = 0
            ' Sum of the totals of lines whose _ApplyFuelLevy is Yes. Together with SubTotal it
            ' forms the base for the oversize-load percentage.
            Dim dOnForwardingLevySubTotal As Decimal = 0
            ' Sum of the OnforwardingCharge and OnforwardingByQty totals, compared with the
            ' onforwarding minimum after the loop.
            Dim dOnForwardingLevy As Decimal = 0
            Dim bPalletPricesMissing As Boolean = False
            Dim dUnitCharge As Decimal = 0
            Dim dNewExtraChargeTotal As Decimal = 0
            Dim dNewExtraChargeRate As Decimal = 0
            Dim dPalletOverhangRate As Decimal = 0
            Dim blnMissing As Boolean = False
            Dim sChargeDescription As String = String.Empty
            ' Three groups of settings are read. CONSIGN_EXTRA_CHARGE holds the excess-weight
            ' options, CONSIGNMENT holds the tail-lift and hand-unload quantity switches, and
            ' PRICING holds the tonnes option used in the cubic-conversion text.
            Dim typDefaultVar As New clsDefaultValueVar(typConnection, "CONSIGN_EXTRA_CHARGE")
            Dim typDefaultVarConsign As New clsDefaultValueVar(typConnection, "CONSIGNMENT")
            Dim typDefaultVarPrice As New clsDefaultValueVar(typConnection, "PRICING")
            Dim bCubicConversion As Boolean = False
            ' When Yes, a pallet line's chargeable weight becomes the larger of its dead weight
            ' and its cubic-converted weight during the pallet excess-weight pass.
            bCubicConversion = typDefaultVar.GetValue_DefaultValue("EXCESS_WEIGHT_USE_CUBIC") = clsYesNoVar.Yes(typConnection)
            Dim typTempConsignment As LANTAVIA.Entities.cls_TMS_Consignment = typConsignment
            Dim bIncludesPallet As Boolean = False
            Dim bAlreadyIncludesPallet As Boolean = False
            ' dPalletQty counts items on pallet lines and dItemsNoPallet adds up the items of
            ' every line. The CONSIGNMENT switches read in the charge loop decide which of the two
            ' becomes a tail-lift, side-load or hand-unload quantity.
            Dim dPalletQty As Int64 = 0
            Dim dItemsNoPallet As Int64 = 0
            Dim dChargeablePalletID As Int64 = 0
            ' Totals for the pallet excess-weight charge: the chargeable weight over all pallet
            ' lines, the kilograms above the threshold summed across lines, and the rate found for
            ' the PalletExcessWeight charge.
            Dim dTotalChargeableWeight As Double = 0
            Dim dExcessPalletWeight As Double = 0
            Dim dPalletExcessRate As Double = 0
            ' Search outcomes for the two pricing codes behind a HomeDelivery charge. Both must be
            ' TrueValue for that line to count as priced.
            Dim eHomeDeliveryPercentResult As TrueFalseErrorType
            Dim eHomeDeliveryValueResult As TrueFalseErrorType = Nothing
            ' Per-line results from the multiplier calculation. The list stays empty unless
            ' USE_EXCESS_WEIGHT_MULTIPLIER is Yes, and an ExcessWeightMultiplier charge line is
            ' built from it.
            Dim lstRates As List(Of cls_ConsignmentLineRate) = New List(Of cls_ConsignmentLineRate)
            ' The two modes exclude each other. With the multiplier setting on, excess weight
            ' comes from lstRates and this pass only counts items. Otherwise pallet excess weight
            ' is measured line by line in the Else branch.
            If typDefaultVar.GetValue_DefaultValue("USE_EXCESS_WEIGHT_MULTIPLIER") = clsYesNoVar.Yes(typConnection) Then
                ' This default value makes the program use the calc by line that was originally intended, just in case
                lstRates = CalculateExtraChargeUsingExcessWeightMultiplier(typConnection, typConsignment, typCommodityVar, typCalc, lstAssocPrcCodes, sCubicUOM)
                ' In this mode only item counts are gathered; no weight is measured.
                For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                    ' A line counts as a pallet when its commodity code equals PALLET in any
                    ' letter case. Failing that, it counts when the commodity's FlagField1
                    ' evaluates to 1 through Val, so a non-numeric flag reads as 0.
                    bIncludesPallet = typLine._CommodityCode.ToUpper = "PALLET".ToUpper
                    If Not bIncludesPallet Then
                        If Val(typCommodityVar.GetCommodity(typLine.CommodityID, ReturnTypes.FlagField1)) = 1 Then
                            ' this could be possible where the Pallet is priced by using the excess weight code (HDV)
                            bIncludesPallet = True
                        End If
                    End If
                    ' Added for every line, pallet or not.
                    dItemsNoPallet += typLine.Metrics.Items
                    If bIncludesPallet Then
                        dPalletQty += typLine.Metrics.Items
                    End If
                Next
            Else
                'This is where the by line type calculate happens normally
                dExcessPalletWeight = 0
                ' An indexed loop, so the matching line in typConsignment.ConsignmentLines can be
                ' passed to DescribeCubicConversion.
                For i = 0 To typTempConsignment.ConsignmentLines.Count - 1
                    Dim typLine As cls_TMS_ConsignmentLine = typTempConsignment.ConsignmentLines(i)
                    ' The same pallet test as in the multiplier branch.
                    bIncludesPallet = typLine._CommodityCode.ToUpper = "PALLET".ToUpper
                    If Not bIncludesPallet Then
                        If Val(typCommodityVar.GetCommodity(typLine.CommodityID, ReturnTypes.FlagField1)) = 1 Then
                            ' this could be possible where the Pallet is priced by using the excess weight code (HDV)
                            bIncludesPallet = True
                        End If
                    End If
                    dItemsNoPallet += typLine.Metrics.Items
                    If bIncludesPallet Then
                        Dim dExcessWeight As Double = 0
                        Dim dChargeableWeight As Decimal = 0
                        Dim dTonnes As Decimal = 0
                        bAlreadyIncludesPallet = True
                        ' Unlike the multiplier mode, this adds the line's Pallets as well as its
                        ' Items. The same sum scales the weight threshold in the excess
                        ' calculation.
                        dPalletQty += typLine.Metrics.Items + typLine.Metrics.Pallets
                        dChargeableWeight = typLine.Metrics.Weight
                        ' Example: a weight of 400 kg, a conversion factor of 250 and 2 cubic
                        ' units give 500, which beats 400, so 500 kg becomes the chargeable
                        ' weight. With the setting off, or with a converted weight no larger than
                        ' the dead weight, the dead weight stands.
                        If bCubicConversion AndAlso typLine._decCubicConversion * typLine.Metrics.Cubic > dChargeableWeight Then
                            dChargeableWeight = typLine._decCubicConversion * typLine.Metrics.Cubic
                            ' dTonnes only feeds the description. With USE_TONNES_FOR_WEIGHT_CALC
                            ' set to Yes, the 500 kg example is shown as 0.5.
                            If typDefaultVarPrice.GetValue_DefaultValue("USE_TONNES_FOR_WEIGHT_CALC") = clsYesNoVar.Yes(typConnection) Then
                                dTonnes = dChargeableWeight / 1000
                            Else
                                dTonnes = dChargeableWeight
                            End If
                            DescribeCubicConversion(True, typConsignment.ConsignmentLines(i), typLine._decCubicConversion, typLine.Metrics.Cubic, dTonnes, sCubicUOM, typConnection)
                        End If
                        ' Totalled over all pallet lines, not only those above the limit.
                        dTotalChargeableWeight += dChargeableWeight
                        ' The threshold applies per pallet unit. With a threshold of 300 kg and
                        ' Items plus Pallets of 1, the 500 kg line is 200 kg over. A negative
                        ' result means the line is under the limit.
                        dExcessWeight = dChargeableWeight - typCalc.dPalletExcessWeightThreshold * (typLine.Metrics.Items + typLine.Metrics.Pallets)
                        ' A threshold of zero or less stops any excess from being accumulated;
                        ' that case is reported after the loop.
                        If dExcessWeight > 0 AndAlso Not blnMissing AndAlso typCalc.dPalletExcessWeightThreshold > System.Decimal.Zero Then
                            dExcessPalletWeight += dExcessWeight
                            typLine.CalcDescription.AppendLine(($"Pallet weight of {FormQty(dChargeableWeight)} Kg exceeds Excess Weight limit of {FormQty(typCalc.dPalletExcessWeightThreshold * (typLine.Metrics.Items + typLine.Metrics.Pallets))} Kg by {FormQty(dExcessWeight)} Kg"))
                            ' Overwritten by each line that is over the limit, so the last such
                            ' line decides which chargeable commodity the excess-weight price is
                            ' searched for.
                            dChargeablePalletID = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, typLine._CommodityCode, typConnection, typCommodityVar).ChargeableCommodityID
                        End If
                    End If
                Next
                ' Reached only when at least one pallet line exists, so consignments without
                ' pallets get no threshold or price warnings.
                If bAlreadyIncludesPallet Then
                    If blnMissing Then
                        dExcessPalletWeight = dTotalChargeableWeight - (typCalc.dPalletExcessWeightThreshold * dPalletQty)
                    End If
                    ' A missing threshold marks the whole extra-charge set as not priced, even
                    ' though pricing carries on.
                    If typCalc.dPalletExcessWeightThreshold <= System.Decimal.Zero Then
                        typTempConsignment.ExtraChargesPricedOK = YesNoType.No
                        typTempConsignment.ExtraChargeCalcDescription.AppendLine(($"* Pallet Excess Weight Limit not found!"))
                    End If
                    ' The rate is looked up once for the whole consignment, using
                    ' dChargeablePalletID from the last line over the limit. It is applied to the
                    ' summed excess when the PalletExcessWeight charge line is reached.
                    If dExcessPalletWeight > 0 Then
                        If blnMissing Then
                            typTempConsignment.ExtraChargeCalcDescription.AppendLine(($"Pallet weight of {FormQty(dTotalChargeableWeight)} Kg exceeds Excess Weight limit of {FormQty(typCalc.dPalletExcessWeightThreshold * dPalletQty)} Kg by {FormQty(dExcessPalletWeight)} Kg"))
                        End If
                        Dim bPalletChargeFound As Boolean = False
                        Dim typPalletExcessCharge As LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges = GetChargeFromExtraChargeItems(typConsignment, lstAssocPrcCodes, enumInternalPricingCode.PalletExcessWeight, bPalletChargeFound, True, typConnection, dChargeablePalletID)
                        ' A missing price sets bPalletPricesMissing, which adds a further note
                        ' after all charges are priced. dPalletExcessRate stays at 0, so the
                        ' excess-weight charge line totals 0.
                        If Not bPalletChargeFound Then
                            bPalletPricesMissing = True
                            typTempConsignment.ExtraChargesPricedOK = YesNoType.No
                            typTempConsignment.ExtraChargeCalcDescription.AppendLine(($"* Pallet Excess Weight prices not found!"))
                        Else
                            dPalletExcessRate = typPalletExcessCharge.Rate
                        End If
                    End If
                End If
            End If
            ' Main pass. Each extra-charge line is matched to an internal pricing code and its
            ' search quantity adjusted. Its quantity, rate and total are then set by that code's
            ' rule, and a description line is written.
            For i = 0 To typTempConsignment.ExtraChargeLines.Length - 1
                Dim eCalcMethod As ePricingCalculationMethod = enumExtraPricingCalculationMethod.PerItemSearchByQty
                Dim typPriceSearch As cls_PricingSearch = Nothing
                ' Both switches are read for each line. When a switch is True, the related
                ' tail-lift, side-load or hand-unload quantity becomes dItemsNoPallet; otherwise
                ' it becomes dPalletQty.
                Dim bHideTailLift As Boolean = typDefaultVarConsign.GetValue_MandatoryValue("CN_SHOW_TAIL_LIFT")
                Dim bHideHandUnload As Boolean = typDefaultVarConsign.GetValue_MandatoryValue("CN_SHOW_HAND_UNLOAD")
                ' Set by the minimum-value checks in the pricing branches. The description step
                ' uses them to show how much was added to reach the minimum.
                Dim bMinimumHasBeenApplied As Boolean = False
                Dim dMinimumValueApplied As Decimal = 0
                ' Lines with ChargeID 0 are skipped here and removed by the ChargeID filter at the
                ' end.
                If typTempConsignment.ExtraChargeLines(i).ChargeID = 0 Then
                    Continue For
                End If
                Dim eCurrentCalc As enumInternalPricingCode = enumInternalPricingCode.NotSet
                ' Charge definitions come from a shared cache keyed by ChargeID. Their
                ' PricingCodePID links the line to a pricing code in lstAssocPrcCodes.
                Dim typCharges As LANTAVIA.Entities.cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge(typTempConsignment.ExtraChargeLines(i).ChargeID, typConnection)
                Dim bPricingCodeExists As Boolean = False
                ' After the search, pcIndex is the position of the first matching code, or
                ' lstAssocPrcCodes.Count when nothing matches. The later check that pcIndex is
                ' below Count relies on this.
                Dim pcIndex As Integer = 0
                For Each pc In lstAssocPrcCodes
                    If pc.prmPricingCode.ID = typCharges.PricingCodePID Then
                        bPricingCodeExists = True
                        Exit For
                    End If
                    pcIndex += 1
                Next
                If bPricingCodeExists Then
                    eCurrentCalc = lstAssocPrcCodes(pcIndex).eInternalPricingEnum
                    ' A pricing code without a cached search gets one built from this extra-charge
                    ' line and run with the line's own quantity. A FalseValue result marks only
                    ' this line as not priced.
                    If lstAssocPrcCodes(pcIndex).LastPricingSearch Is Nothing Then
                        typPriceSearch = New cls_PricingSearch
                        typPriceSearch = lstAssocPrcCodes(pcIndex).AssignExtraChargeValuesToPricingCode(typConsignment, i)
                        lstAssocPrcCodes(pcIndex).AssignToPricingSearch(typPriceSearch, enumPricingTableType.ExtraCharge)
                        typPriceSearch.SearchQuantity = typTempConsignment.ExtraChargeLines(i).Quantity
                        If lstAssocPrcCodes(pcIndex).SearchPricingValues(typPriceSearch, True, True, False) = TrueFalseErrorType.FalseValue Then
                            typTempConsignment.ExtraChargeLines(i)._PricedOK = YesNoType.No
                        End If
                    End If
                    ' This is tested separately rather than as an Else of the block above. If
                    ' LastPricingSearch is still Nothing here, the freshly built search stays in
                    ' typPriceSearch and eCalcMethod keeps PerItemSearchByQty.
                    If Not lstAssocPrcCodes(pcIndex).LastPricingSearch Is Nothing Then
                        typPriceSearch = lstAssocPrcCodes(pcIndex).LastPricingSearch
                        ' The calculation method stored on the pricing code decides which
                        ' consignment measure becomes the search quantity. Each change is re-run
                        ' with SearchChangedQty and stored back as LastPricingSearch, so later
                        ' charge lines sharing the code see the updated search.
                        eCalcMethod = lstAssocPrcCodes(pcIndex).GetFeedBackEnum(enumPricingTableType.ExtraChargesCalcMethod)
                        'If the quantity in the pricing code determines the pricing then be sure that the appropriate qty is determined
                        Select Case eCalcMethod
                            ' Searches by the consignment's total cubic instead of the line
                            ' quantity.
                            Case enumExtraPricingCalculationMethod.PerCubicMetreSearchByLinearQty
                                typPriceSearch.SearchQuantity = typConsignment.GetTotalCubic(-1)
                                typPriceSearch.SearchChangedQty()
                                lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                            ' Per kilogram uses the total weight with the per-line cubic
                            ' conversions in dicCubicConversionsPerLine. The per-tonne case below
                            ' passes Nothing for those conversions.
                            Case enumExtraPricingCalculationMethod.PerKilogramSearchByWeight
                                typPriceSearch.SearchQuantity = typConsignment.GetTotalWeight(dicCubicConversionsPerLine, eOverallMethod, -1)
                                typPriceSearch.SearchChangedQty()
                                lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                            Case enumExtraPricingCalculationMethod.PerTonneSearchByWeight
                                typPriceSearch.SearchQuantity = typConsignment.GetTotalWeight(Nothing, eOverallMethod, -1)
                                typPriceSearch.SearchChangedQty()
                                lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                            ' Per-item searches keep the quantity set when the search was built.
                            Case enumExtraPricingCalculationMethod.PerItemSearchByQty
                                ' Nothing here
                            Case Else
                                ' For any other method the quantity depends on the charge type.
                                ' Lift, side-load and hand-unload charges change the search
                                ' quantity only when the matching consignment flag is Yes.
                                Select Case eCurrentCalc
                                    Case enumInternalPricingCode.TailLift
                                        If typTempConsignment.IsTailLift = YesNoType.Yes Then
                                            'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                            If bHideTailLift Then
                                                typPriceSearch.SearchQuantity =
                                                    dItemsNoPallet
                                            Else
                                                typPriceSearch.SearchQuantity =
                                                    dPalletQty
                                            End If
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                    Case enumInternalPricingCode.TailLiftDelivery
                                        If typTempConsignment.IsTailLiftDelivery = YesNoType.Yes Then
                                            'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                            If bHideTailLift Then
                                                typPriceSearch.SearchQuantity =
                                                    dItemsNoPallet
                                            Else
                                                typPriceSearch.SearchQuantity =
                                                    dPalletQty
                                            End If
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                    Case enumInternalPricingCode.TailLiftPickup
                                        If typTempConsignment.IsTailLiftPickup = YesNoType.Yes Then
                                            'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                            If bHideTailLift Then
                                                typPriceSearch.SearchQuantity =
                                                    dItemsNoPallet
                                            Else
                                                typPriceSearch.SearchQuantity =
                                                    dPalletQty
                                            End If
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                    Case enumInternalPricingCode.SideLoadPickup
                                        If typTempConsignment.IsSideLoadPickup = YesNoType.Yes Then
                                            'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                            If bHideTailLift Then
                                                typPriceSearch.SearchQuantity =
                                                    dItemsNoPallet
                                            Else
                                                typPriceSearch.SearchQuantity =
                                                    dPalletQty
                                            End If
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                    Case enumInternalPricingCode.SideLoadDelivery
                                        If typTempConsignment.IsSideLoadDelivery = YesNoType.Yes Then
                                            'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                            If bHideTailLift Then
                                                typPriceSearch.SearchQuantity =
                                                            dItemsNoPallet
                                            Else
                                                typPriceSearch.SearchQuantity =
                                                            dPalletQty
                                            End If
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                    Case enumInternalPricingCode.HandUnload
                                        If typTempConsignment.IsHandUnload = YesNoType.Yes Then
                                            'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                            If bHideHandUnload Then
                                                typPriceSearch.SearchQuantity =
                                                    dItemsNoPallet
                                            Else
                                                typPriceSearch.SearchQuantity =
                                                    dPalletQty
                                            End If
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                    ' Out-of-area and island charges search by the line's own
                                    ' quantity. The search is re-run only when that quantity
                                    ' differs from the cached one.
                                    Case enumInternalPricingCode.OutOfArea, enumInternalPricingCode.IslandDelivery
                                        If typPriceSearch.SearchQuantity <> typTempConsignment.ExtraChargeLines(i).Quantity Then
                                            'Only change the quantity if it is different from the cache quantity
                                            typPriceSearch.SearchQuantity = typTempConsignment.ExtraChargeLines(i).Quantity
                                            typPriceSearch.SearchChangedQty()
                                            lstAssocPrcCodes(pcIndex).LastPricingSearch = typPriceSearch
                                        End If
                                End Select
                        End Select
                        ' Recharge rate lines search by the line's quantity but skip the rate
                        ' assignment that follows.
                        If eCurrentCalc = enumInternalPricingCode.RechargeRate Then
                            ' When using the recharge value, get the recharge quantity to apply
                            typPriceSearch.SearchQuantity = typTempConsignment.ExtraChargeLines(i).Quantity
                        End If
                        ' The fixed value is the default unit charge.
                        dUnitCharge = typPriceSearch.FixedValue
                        ' Example for a line that is not overridden: fixed 0, variable 2.5 and
                        ' search quantity 12 give a rate of 2.5 and a line quantity of 12. A fixed
                        ' value of 5 would give a rate of 5 and leave the quantity alone.
                        ' Overridden lines keep their rate in both cases.
                        If eCurrentCalc <> enumInternalPricingCode.RechargeRate Then
                            'THE LINE ADDED HERE IS TO OVERRIDE THE FIXED PRICE AND USE THE VARIABLE PRICE WHEN THE FIXED PRICE IS 0
                            '***THIS WOULD NEED TO BE REMOVED IF THIS WERE WRONG***

                            If dUnitCharge = System.Decimal.Zero AndAlso typPriceSearch.VariableValue <> 0 AndAlso typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                                dUnitCharge = typPriceSearch.VariableValue
                                typTempConsignment.ExtraChargeLines(i).Quantity = typPriceSearch.SearchQuantity
                            End If
                            If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                                typTempConsignment.ExtraChargeLines(i).Rate = dUnitCharge
                            End If
                        End If
                    End If
                ElseIf typCharges.PricingCodePID > 0 Then
                    ' The charge names a pricing code that is not in lstAssocPrcCodes. The code's
                    ' NumField10 points to an INTERNAL_PRICING_CODE record whose NumField1 gives
                    ' the calculation type, so the line is still routed by type but has no pricing
                    ' search.
                    Dim typPricingCode As New cls_Param
                    Dim Detail As New cls_Param
                    typPricingCode = clsParamVar.GetClass(typConnection, "PRICING_CODE", typCharges.PricingCodePID, False)
                    Detail = clsParamVar.GetClass(typConnection, "INTERNAL_PRICING_CODE", CLng(typPricingCode.NumField10), False)
                    eCurrentCalc = CInt(Detail.NumField1)
                Else
                    ' With no pricing code at all, the NotSet branch prices the line from its own
                    ' quantity and rate and tags the description as code not found.
                    eCurrentCalc = enumInternalPricingCode.NotSet
                End If
                'Clear pricing messages etc
                Dim bPriceMessageAdded As Boolean = True
                ' bPriceMessageAdded, declared just above, defaults to True. Branches that write
                ' their own text, or that price nothing, clear it so the generic description line
                ' is not added.
                Dim bAddSurcharge As Boolean = False
                ' Set only in the NotSet branch; it appends a "Pricing Code not found" note to the
                ' line's description.
                Dim tbHadError As Boolean = False

                Dim bCumulativePrice As Boolean = False
                Dim sCumulativeInfo As String = String.Empty
                ' True only when a matching pricing code was found; the code's cumulative setting
                ' then decides whether quantity breaks are summed. Otherwise an empty search is
                ' created so the later reads of FixedValue, MinimumValue and similar properties
                ' have an object to read.
                If pcIndex < lstAssocPrcCodes.Count Then
                    bCumulativePrice = lstAssocPrcCodes(pcIndex).GetFeedBackEnum(enumPricingTableType.ExtraChargesCumulative) = enumDebtorPricingMethod.Cumulative
                Else
                    'Only a checking variable (for if it is a cumulative break)
                    typPriceSearch = New cls_PricingSearch
                End If

                ' Routes by internal pricing code. Most branches leave overridden lines alone and
                ' add the line total to dFuelLevySubTotal. Branches ending in Continue For skip
                ' both the subtotal and the description step.
                Select Case eCurrentCalc
                    Case enumInternalPricingCode.NotSet
                        tbHadError = True
                        bAddSurcharge = False
                        bPriceMessageAdded = True
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                    ' With a fixed price and no variable price, the charge is a flat amount, or a
                    ' cumulative break price when configured. A quantity-break result zeroes the
                    ' rate so the description does not show quantity times rate.
                    Case enumInternalPricingCode.OutOfArea, enumInternalPricingCode.IslandDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If Not typPriceSearch Is Nothing AndAlso typPriceSearch.FixedValue > 0 AndAlso typPriceSearch.VariableValue = 0 Then
                                If bCumulativePrice Then
                                    typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0, typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                    typTempConsignment.ExtraChargeLines(i).Rate = 0
                                Else
                                    typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue
                                    If typPriceSearch.IsQuantityBreak <> 0 Then
                                        typTempConsignment.ExtraChargeLines(i).Rate = 0
                                    End If
                                End If
                            Else
                                ' A zero quantity is raised to 1 so that quantity times rate is
                                ' not zero. For a quantity break with a fixed value the total is
                                ' fixed plus search quantity times variable, for example 20 + 4 ×
                                ' 5 = 40.
                                If typTempConsignment.ExtraChargeLines(i).Quantity = 0 Then
                                    typTempConsignment.ExtraChargeLines(i).Quantity = 1
                                End If
                                If bCumulativePrice Then
                                    typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0, typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                    typTempConsignment.ExtraChargeLines(i).Rate = 0
                                Else
                                    If typPriceSearch.IsQuantityBreak <> 0 AndAlso typPriceSearch.FixedValue > 0 Then
                                        typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue + (typPriceSearch.SearchQuantity * typPriceSearch.VariableValue)
                                        typTempConsignment.ExtraChargeLines(i).Rate = 0
                                    Else
                                        typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                                    End If
                                End If
                            End If
                        End If
                        ' The minimum applies even to overridden lines. Example: a total of 30 and
                        ' a minimum of 50 record 20 as applied and raise the total to 50, and the
                        ' description reports the added 20.
                        If Not typPriceSearch Is Nothing AndAlso typPriceSearch.MinimumValue > typTempConsignment.ExtraChargeLines(i).Total Then
                            dMinimumValueApplied = typPriceSearch.MinimumValue - typTempConsignment.ExtraChargeLines(i).Total
                            typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.MinimumValue
                            bMinimumHasBeenApplied = True
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' A percentage of the consignment subtotal: a rate of 5 on a subtotal of 200
                    ' gives a quantity of 1 and a total of 10.
                    Case enumInternalPricingCode.ExtraCubicConversion
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            typTempConsignment.ExtraChargeLines(i).Total = typConsignment.SubTotal * (typTempConsignment.ExtraChargeLines(i).Rate * 0.01)
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Excess and overhang charges end with a quantity of 1, so the total equals
                    ' the rate. For overhang charges the line index is also recorded for the
                    ' takeover step after the loop.
                    Case enumInternalPricingCode.ExcessWeight, enumInternalPricingCode.ExcessCubic, enumInternalPricingCode.PalletOverhang, enumInternalPricingCode.PalletOverhangByWidth
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            ' Per-cubic-metre searches fold fixed, variable and minimum into one
                            ' rounded rate. Fixed 10, variable 4 and quantity 3 give 22. With a
                            ' minimum of 25 the rate becomes 25, and 25 is recorded as the minimum
                            ' applied, which is reported if a pallet overhang charge takes over
                            ' the consignment.
                            If eCalcMethod = enumExtraPricingCalculationMethod.PerCubicMetreSearchByLinearQty AndAlso Not typPriceSearch Is Nothing Then
                                typTempConsignment.ExtraChargeLines(i).Rate = System.Math.Round(System.Math.Max(typPriceSearch.FixedValue + (typPriceSearch.VariableValue * typPriceSearch.SearchQuantity), typPriceSearch.MinimumValue), 2)
                                If typPriceSearch.MinimumValue > typPriceSearch.FixedValue + (typPriceSearch.VariableValue * typPriceSearch.SearchQuantity) Then
                                    typTempConsignment.ExtraChargeLines(i)._MinimumValueAmountApplied = typPriceSearch.MinimumValue
                                End If
                            End If
                            typTempConsignment.ExtraChargeLines(i).Quantity = 1

                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                        ' The last pallet overhang line seen is remembered. After the loop it
                        ' replaces the subtotal and all other charges.
                        If eCurrentCalc = enumInternalPricingCode.PalletOverhang Or eCurrentCalc = enumInternalPricingCode.PalletOverhangByWidth Then
                            iOnForwardingLevyIdx = i
                        End If
                    ' The quantity starts at 0 and is set from the item counts when the
                    ' sender/receiver defaults ask for hand unload or the consignment is flagged
                    ' for it. With neither, the line totals 0.
                    Case enumInternalPricingCode.HandUnload
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Quantity = 0
                            If typSenderReceiverDefaults.ID > 0 AndAlso typSenderReceiverDefaults.ApplyHandUnloadFlag = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                If bHideHandUnload Then
                                    typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                                Else
                                    typTempConsignment.ExtraChargeLines(i).Quantity = dPalletQty
                                End If
                            End If
                            If typTempConsignment.IsHandUnload = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                If bHideHandUnload Then
                                    typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                                Else
                                    typTempConsignment.ExtraChargeLines(i).Quantity = dPalletQty
                                End If
                            End If
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Like most of the simple charges that follow, the total is quantity times
                    ' rate unless the line is overridden.
                    Case enumInternalPricingCode.AdditionalHours
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' The Below variant applies only to consolidated child consignments, and the
                    ' plain variant only to the others. Instead of producing a line amount, the
                    ' charge's FixedAmount raises typCalc's document minimum when it is larger,
                    ' marking the minimum as coming from an extra charge. The line is zeroed,
                    ' writes no description and adds nothing to the subtotals.
                    Case enumInternalPricingCode.Onforwarding, enumInternalPricingCode.OnforwardingBelow
                        'Consignment level forwarding charge
                        If (typConsignment.IsConsolidatedChild = YesNoType.Yes And eCurrentCalc = enumInternalPricingCode.OnforwardingBelow Or
                            typConsignment.IsConsolidatedChild = YesNoType.No And eCurrentCalc = enumInternalPricingCode.Onforwarding) And
                            typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            ' Example: a document minimum of 60 and a FixedAmount of 75 raise the
                            ' minimum to 75; a FixedAmount of 50 leaves it at 60.
                            If typCalc.decDocumentMinimum < typTempConsignment.ExtraChargeLines(i).FixedAmount Then
                                typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.ExtraCharge
                                typCalc.decDocumentMinimum = typTempConsignment.ExtraChargeLines(i).FixedAmount
                            End If
                            typTempConsignment.ExtraChargeLines(i).Quantity = 0
                            typTempConsignment.ExtraChargeLines(i).Total = 0
                            bPriceMessageAdded = False
                        End If
                    Case enumInternalPricingCode.VolumeDiscount
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.BasicCharge
                        ' Adds a note saying how the basic charge was counted. This branch does
                        ' not change the quantity itself.
                        Select Case typCalc.eBasicChargeMethod
                            Case enumWeightBasicChargeMethod.PerConsignment
                                typConsignment.ExtraChargeCalcDescription.AppendLine($"(Basic charge per consignment if loaded with weight based items)")
                            Case enumWeightBasicChargeMethod.PerConsignmentLine
                                typConsignment.ExtraChargeCalcDescription.AppendLine($"(Basic charge per consignment line containing weight based item)")
                            Case enumWeightBasicChargeMethod.PerChargeableProduct
                                typConsignment.ExtraChargeCalcDescription.AppendLine($"(Basic charge per chargeable weight based product)")
                        End Select
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.DangerousGoods
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.FixedCostPlusPercentage, enumInternalPricingCode.FixedCostPlusByLine
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.WaitingTime
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.BookingFee
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Cumulative codes price the quantity through GetCumulativePrice over the
                    ' search's breaks. A quantity break with a fixed value gives fixed plus
                    ' quantity times variable; otherwise the total is quantity times rate. The
                    ' rate is zeroed in the first two cases so the description does not imply
                    ' quantity times rate. A minimum from the search then tops the total up, even
                    ' on overridden lines.
                    Case enumInternalPricingCode.PalletFee
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If bCumulativePrice Then
                                typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0, typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            ElseIf typPriceSearch.IsQuantityBreak <> 0 AndAlso typPriceSearch.FixedValue > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue + (typPriceSearch.SearchQuantity * typPriceSearch.VariableValue)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            Else
                                typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                            End If
                        End If
                        If Not typPriceSearch Is Nothing AndAlso typPriceSearch.MinimumValue > typTempConsignment.ExtraChargeLines(i).Total Then
                            dMinimumValueApplied = typPriceSearch.MinimumValue - typTempConsignment.ExtraChargeLines(i).Total
                            typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.MinimumValue
                            bMinimumHasBeenApplied = True
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.Surcharges
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Priced the same way as the pallet fee: cumulative, quantity break or
                    ' quantity times rate, then the minimum.
                    Case enumInternalPricingCode.PalletExchange
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If bCumulativePrice Then
                                typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0, typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            ElseIf typPriceSearch.IsQuantityBreak <> 0 AndAlso typPriceSearch.FixedValue > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue + (typPriceSearch.SearchQuantity * typPriceSearch.VariableValue)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            Else
                                typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                            End If
                        End If
                        If Not typPriceSearch Is Nothing AndAlso typPriceSearch.MinimumValue > typTempConsignment.ExtraChargeLines(i).Total Then
                            dMinimumValueApplied = typPriceSearch.MinimumValue - typTempConsignment.ExtraChargeLines(i).Total
                            typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.MinimumValue
                            bMinimumHasBeenApplied = True
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' The tail-lift quantity follows the CN_SHOW_TAIL_LIFT switch, but only when
                    ' the consignment is flagged for tail lift; otherwise the line keeps its
                    ' quantity.
                    Case enumInternalPricingCode.TailLift
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.IsTailLift = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                If bHideTailLift Then
                                    typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                                Else
                                    typTempConsignment.ExtraChargeLines(i).Quantity = dPalletQty
                                End If
                            End If
                        End If
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' The delivery and pickup tail-lift and side-load charges take dItemsNoPallet
                    ' when flagged, whatever the CN_SHOW_TAIL_LIFT switch used when setting their
                    ' search quantity.
                    Case enumInternalPricingCode.TailLiftDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.IsTailLiftDelivery = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                            End If
                        End If
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.TailLiftPickup
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.IsTailLiftPickup = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                            End If
                        End If
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total

                    Case enumInternalPricingCode.SideLoadPickup
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.IsSideLoadPickup = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                            End If
                        End If
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.SideLoadDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.IsSideLoadDelivery = YesNoType.Yes Then
                                'Will only switch to line total quantity when measurement is set or a pallet isn't selected.
                                typTempConsignment.ExtraChargeLines(i).Quantity = dItemsNoPallet
                            End If
                        End If
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Priced the same way as the pallet fee, including the minimum top-up.
                    Case enumInternalPricingCode.StopRun
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If bCumulativePrice Then
                                typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0,
                                                                                              typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            ElseIf typPriceSearch.IsQuantityBreak <> 0 AndAlso typPriceSearch.FixedValue > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue + (typPriceSearch.SearchQuantity * typPriceSearch.VariableValue)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            Else
                                typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                            End If
                        End If
                        If Not typPriceSearch Is Nothing AndAlso typPriceSearch.MinimumValue > typTempConsignment.ExtraChargeLines(i).Total Then
                            dMinimumValueApplied = typPriceSearch.MinimumValue - typTempConsignment.ExtraChargeLines(i).Total
                            typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.MinimumValue
                            bMinimumHasBeenApplied = True
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.AfterHoursDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.WeekendDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Toll totals are recomputed from quantity and rate even on overridden lines.
                    Case enumInternalPricingCode.Toll
                        typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.Miscellaneous1
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.Miscellaneous2
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.Miscellaneous3
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Uses the first pass. For example, 200 kg over the limit at a rate of 0.15
                    ' gives a quantity of 200, a rate of 0.15 and a total of 30. With no excess
                    ' the line is zeroed but keeps its rate.
                    Case enumInternalPricingCode.PalletExcessWeight
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If dExcessPalletWeight > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = dExcessPalletWeight
                                typTempConsignment.ExtraChargeLines(i).Rate = dPalletExcessRate
                                typTempConsignment.ExtraChargeLines(i).Total = dPalletExcessRate * dExcessPalletWeight
                            Else
                                typTempConsignment.ExtraChargeLines(i).Quantity = 0
                                typTempConsignment.ExtraChargeLines(i).Total = 0
                            End If
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' The quantity is the summed weight, the total is the summed rates, and the
                    ' rate is their ratio, a weight-averaged rate. Entries of 12 on 40 kg and 18
                    ' on 60 kg give a quantity of 100, a total of 30 and a rate of 0.30. The
                    ' branch writes its own description, so the generic line is suppressed.
                    Case enumInternalPricingCode.ExcessWeightMultiplier
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If lstRates.Count > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = lstRates.Sum(Function(x) x.Weight)
                                typTempConsignment.ExtraChargeLines(i).Rate = lstRates.Sum(Function(x) x.Rate) / lstRates.Sum(Function(x) x.Weight)
                                typTempConsignment.ExtraChargeLines(i).Total = lstRates.Sum(Function(x) x.Rate)
                                Dim sMultiplierInfo As String = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of Averaged Excess Weight Multiplier at ${FormQty(typTempConsignment.ExtraChargeLines(i).Rate)} = {FormQty(typTempConsignment.ExtraChargeLines(i).Total)}"
                                typConsignment.ExtraChargeCalcDescription.AppendLine(sMultiplierInfo)
                                bPriceMessageAdded = False
                            Else
                                bPriceMessageAdded = False
                                typTempConsignment.ExtraChargeLines(i).Quantity = 0
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                                typTempConsignment.ExtraChargeLines(i).Total = 0
                            End If
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Charged once per consignment, so the quantity is forced to 1; the time-slot
                    ' and residential charges below do the same.
                    Case enumInternalPricingCode.FlatFee
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.TimeSlotPickup, enumInternalPricingCode.TimeSlotDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.ResidentialDelivery
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' A quantity of zero or less is raised to 1 before multiplying; handling and
                    ' onforwarding charges follow the same rule.
                    Case enumInternalPricingCode.AdditionalLabour
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.ExtraChargeLines(i).Quantity <= 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            End If
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Applies the quantity floor of 1, then uses the pallet-fee pricing and
                    ' minimum.
                    Case enumInternalPricingCode.Storage
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.ExtraChargeLines(i).Quantity <= 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            End If
                            If bCumulativePrice Then
                                typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0, typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            ElseIf typPriceSearch.IsQuantityBreak <> 0 AndAlso typPriceSearch.FixedValue > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue + (typPriceSearch.SearchQuantity * typPriceSearch.VariableValue)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            Else
                                typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                            End If
                        End If
                        If Not typPriceSearch Is Nothing AndAlso typPriceSearch.MinimumValue > typTempConsignment.ExtraChargeLines(i).Total Then
                            dMinimumValueApplied = typPriceSearch.MinimumValue - typTempConsignment.ExtraChargeLines(i).Total
                            typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.MinimumValue
                            bMinimumHasBeenApplied = True
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    Case enumInternalPricingCode.Handling
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.ExtraChargeLines(i).Quantity <= 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            End If
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                    ' Also added to dOnForwardingLevy, so it counts towards the onforwarding
                    ' minimum checked after the loop.
                    Case enumInternalPricingCode.OnforwardingCharge
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.ExtraChargeLines(i).Quantity <= 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            End If
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                        dOnForwardingLevy += typTempConsignment.ExtraChargeLines(i).Total
                    ' Informational only: there is no total, no description and nothing added to
                    ' the subtotals.
                    Case enumInternalPricingCode.OnforwardingInfo
                        bAddSurcharge = False
                        bPriceMessageAdded = False
                        Continue For
                    ' Priced like the pallet fee after the quantity floor of 1, and added to
                    ' dOnForwardingLevy as well.
                    Case enumInternalPricingCode.OnforwardingByQty
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.ExtraChargeLines(i).Quantity <= 0 Then
                                typTempConsignment.ExtraChargeLines(i).Quantity = 1
                            End If
                            If bCumulativePrice Then
                                typTempConsignment.ExtraChargeLines(i).Total = GetCumulativePrice(typConnection, typPriceSearch.QtyBreaks, 0, typTempConsignment.ExtraChargeLines(i).Quantity, sCumulativeInfo)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            ElseIf typPriceSearch.IsQuantityBreak <> 0 AndAlso typPriceSearch.FixedValue > 0 Then
                                typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.FixedValue + (typPriceSearch.SearchQuantity * typPriceSearch.VariableValue)
                                typTempConsignment.ExtraChargeLines(i).Rate = 0
                            Else
                                typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate
                            End If
                        End If
                        If Not typPriceSearch Is Nothing AndAlso typPriceSearch.MinimumValue > typTempConsignment.ExtraChargeLines(i).Total Then
                            dMinimumValueApplied = typPriceSearch.MinimumValue - typTempConsignment.ExtraChargeLines(i).Total
                            typTempConsignment.ExtraChargeLines(i).Total = typPriceSearch.MinimumValue
                            bMinimumHasBeenApplied = True
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                        dOnForwardingLevy += typTempConsignment.ExtraChargeLines(i).Total
                    ' Only its position is recorded here. The top-up is worked out after the loop,
                    ' once every onforwarding charge is in dOnForwardingLevy.
                    Case enumInternalPricingCode.OnforwardingMinimum
                        iHandUnload = i
                        bAddSurcharge = False
                        bPriceMessageAdded = False
                        Continue For
                    ' Zeroed for now and priced after the loop, because its percentage base needs
                    ' every fuel-levy-flagged total.
                    Case enumInternalPricingCode.OversizeLoad
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = 0
                        End If
                        iOnForwardingIndex = i
                        bAddSurcharge = False
                        bPriceMessageAdded = False
                        Continue For
                    ' Forces a zero total unless overridden, and skips the description and the
                    ' subtotal.
                    Case enumInternalPricingCode.NoCharge
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            typTempConsignment.ExtraChargeLines(i).Total = 0
                        End If
                        bAddSurcharge = False
                        bPriceMessageAdded = False
                        Continue For
                    Case enumInternalPricingCode.HomeDelivery
                        Dim typPercentCode As clsNewPricingCodeVariables = lstAssocPrcCodes.Where(Function(x) x.eInternalPricingEnum = enumInternalPricingCode.HomeDeliveryPercentage).FirstOrDefault()
                        Dim typAutoValueCode As clsNewPricingCodeVariables = Nothing
                        typPriceSearch = typPercentCode.AssignValuesToPricingCode(typConsignment, 0)
                        typPercentCode.AssignToPricingSearch(typPriceSearch, enumPricingTableType.ExtraCharge)
                        eHomeDeliveryPercentResult = typPercentCode.SearchPricingValues(typPriceSearch, True, False, False)
                        Dim dPercentage As Double = typPriceSearch.FixedValue
                        ' Keyed by the numeric value of LineNumber. Two lines with the same number
                        ' make Add throw, which the Catch turns into a False result.
                        Dim dicLineValues As New Dictionary(Of Long, Double)
                        Dim dMaxValue As Double
                        Dim dHomeDeliveryTotal As Double
                        Dim bMaxApplied As Boolean
                        Dim typHomeDeliveryCharge As cls_TMS_ConsignmentExtraCharges
                        Dim dBaseValue As Double
                        ' eHomeDeliveryValueResult is overwritten for each line, so only the last
                        ' line's search result is checked afterwards.
                        For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                            typAutoValueCode = lstAssocPrcCodes.Where(Function(x) x.eInternalPricingEnum = enumInternalPricingCode.HomeDelivery).FirstOrDefault()
                            typPriceSearch = typAutoValueCode.AssignValuesToPricingCode(typConsignment, Array.IndexOf(typConsignment.ConsignmentLines, typLine))
                            typAutoValueCode.AssignToPricingSearch(typPriceSearch, enumPricingTableType.ExtraCharge)
                            eHomeDeliveryValueResult = typAutoValueCode.SearchPricingValues(typPriceSearch, True, False, False)
                            dicLineValues.Add(CLng(Val(typLine.LineNumber)), typPriceSearch.VariableValue)
                        Next
                        ' Max on an empty dictionary throws, so a consignment with no lines ends
                        ' in the Catch.
                        dMaxValue = dicLineValues.Max(Function(x) x.Value)
                        dHomeDeliveryTotal = 0
                        bMaxApplied = False
                        ' Example at 50%: line A has a value of 40 and 3 items, and line B a value
                        ' of 25 and 2 items. A is the maximum: 40 + 0.5 × 2 × 40 = 80. B gives 0.5
                        ' × 2 × 25 = 25, for a total of 105. bMaxApplied makes sure that on a tie
                        ' only the first line gets the full value.
                        For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                            If Not bMaxApplied And dicLineValues(CLng(Val(typLine.LineNumber))) = dMaxValue Then
                                dHomeDeliveryTotal += dicLineValues(CLng(Val(typLine.LineNumber)))
                                dHomeDeliveryTotal += dPercentage / 100 * (typLine.Items - 1) * dicLineValues(CLng(Val(typLine.LineNumber)))
                                bMaxApplied = True
                            Else
                                dHomeDeliveryTotal += dPercentage / 100 * typLine.Items * dicLineValues(CLng(Val(typLine.LineNumber)))
                            End If
                        Next
                        ' When the line is not overridden, the whole amount becomes a single unit:
                        ' quantity 1 and a rate equal to the total.
                        typHomeDeliveryCharge = typTempConsignment.ExtraChargeLines(i)
                        If typHomeDeliveryCharge.Override = YesNoType.No Then
                            If typHomeDeliveryCharge.Quantity <= 0 Then
                                typHomeDeliveryCharge.Quantity = 1
                            End If
                            typHomeDeliveryCharge.Total = dHomeDeliveryTotal
                            typHomeDeliveryCharge.Rate = dHomeDeliveryTotal
                            typHomeDeliveryCharge.Quantity = 1
                        End If
                        dFuelLevySubTotal += typHomeDeliveryCharge.Total
                        ' Recovers, for the description, the amount the percentage was applied to:
                        ' (105 − 40) × 100 / 50 = 130, which matches 2 × 40 + 2 × 25. A zero
                        ' percentage leaves it at 0 rather than dividing by zero.
                        dBaseValue = 0
                        If dPercentage <> 0 Then
                            dBaseValue = (dHomeDeliveryTotal - dMaxValue) * 100 / dPercentage
                        End If
                        ' A failed search on either code marks this line and the consignment's
                        ' extra charges as not priced, and lists which code failed.
                        If Not eHomeDeliveryPercentResult = TrueFalseErrorType.TrueValue Or Not eHomeDeliveryValueResult = TrueFalseErrorType.TrueValue Then
                            typTempConsignment.ExtraChargeLines(i)._PricedOK = YesNoType.No
                            If eHomeDeliveryValueResult <> TrueFalseErrorType.TrueValue Then
                                typConsignment.ExtraChargeCalcDescription.AppendLine($"Home delivery auto value({typAutoValueCode.prmPricingCode.Code}) rate not found")
                            End If
                            If eHomeDeliveryPercentResult <> TrueFalseErrorType.TrueValue Then
                                typConsignment.ExtraChargeCalcDescription.AppendLine($"Home delivery percentage({typPercentCode.prmPricingCode.Code}) rate not found")
                            End If
                            typConsignment.ExtraChargeCalcDescription.AppendLine("Home Delivery rate unable to be calculated")
                            bPriceMessageAdded = False
                            typConsignment.ExtraChargesPricedOK = YesNoType.No
                        Else
                            typConsignment.ExtraChargeCalcDescription.AppendLine($"Home Delivery rate rate = {FormCurrency(dMaxValue)} + {dPercentage}% of {FormCurrency(dBaseValue)} = {FormCurrency(dHomeDeliveryTotal)}")
                        End If
                    ' Only copies the line's description and price message into the trail.
                    ' Quantity, rate and total are left as they are, and nothing is added to
                    ' dFuelLevySubTotal.
                    Case enumInternalPricingCode.RechargeRate
                        typTempConsignment.ExtraChargeCalcDescription.AppendLine(typTempConsignment.ExtraChargeLines(i).Description)
                        typTempConsignment.ExtraChargeCalcDescription.AppendLine(typConsignment.ExtraChargeLines(i)._PriceMessage.ToString)
                        bPriceMessageAdded = False
                    ' FixedAmount and Rate are kept equal: an empty FixedAmount takes the rate,
                    ' otherwise the rate takes FixedAmount. The total is quantity times
                    ' FixedAmount.
                    Case enumInternalPricingCode.Recharge
                        If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.No Then
                            If typTempConsignment.ExtraChargeLines(i).FixedAmount = 0 Then
                                typTempConsignment.ExtraChargeLines(i).FixedAmount = typTempConsignment.ExtraChargeLines(i).Rate
                            Else
                                typTempConsignment.ExtraChargeLines(i).Rate = typTempConsignment.ExtraChargeLines(i).FixedAmount
                            End If
                            typTempConsignment.ExtraChargeLines(i).Total = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).FixedAmount
                        End If
                        dFuelLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total

                    ' Any code not listed adds a support note; the line's stored total is not
                    ' added to the subtotal.
                    Case Else
                        typConsignment.ExtraChargeCalcDescription.AppendLine("* Extra Charge Code " & typTempConsignment.ExtraChargeLines(i)._ChargeCode & " not managed. Contact support")
                End Select
                Dim sCalcAndTotal As String = ""
                Dim sExtraCharges As String = ""
                Dim CalculatedTotal As Double
                ' Quantity times rate, compared with the stored total to tell whether a minimum, a
                ' fixed part or an override changed the amount.
                CalculatedTotal = typTempConsignment.ExtraChargeLines(i).Quantity * typTempConsignment.ExtraChargeLines(i).Rate

                ' Lines flagged for the fuel levy feed the base of the oversize-load percentage.
                If typTempConsignment.ExtraChargeLines(i)._ApplyFuelLevy = YesNoType.Yes Then
                    dOnForwardingLevySubTotal += typTempConsignment.ExtraChargeLines(i).Total
                End If
                ' The description falls back to the charge code when empty.
                sChargeDescription = typTempConsignment.ExtraChargeLines(i).Description
                If sChargeDescription = "" Then sChargeDescription = typTempConsignment.ExtraChargeLines(i)._ChargeCode
                ' Cumulative lines show the break breakdown from GetCumulativePrice instead of a
                ' rate.
                If bCumulativePrice Then
                    If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.Yes Then
                        sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} (Cumulative Rate - Overridden) {sExtraCharges}{sCumulativeInfo} = {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)}"
                    ElseIf bMinimumHasBeenApplied Then
                        sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} (Cumulative Rate) {sExtraCharges}{sCumulativeInfo} (Minimum value of {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)} applied)"
                    Else
                        sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} (Cumulative Rate) {sExtraCharges}{sCumulativeInfo} = {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)}"
                    End If
                Else
                    ' Compared at 4 decimals so float rounding of quantity times rate does not
                    ' read as a change. When a minimum was applied, the text shows the amount
                    ' before the minimum (total minus dMinimumValueApplied) and how much was
                    ' added.
                    If Math.Round(CalculatedTotal, 4) <> Math.Round(typTempConsignment.ExtraChargeLines(i).Total, 4) Then
                        If bMinimumHasBeenApplied Then
                            If typPriceSearch.FixedValue <> 0 And typTempConsignment.ExtraChargeLines(i).Override <> YesNoType.Yes Then
                                sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} at Fixed amt {FormCurrency(typPriceSearch.FixedValue)} + {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} x {sExtraCharges}{FormCurrency(typPriceSearch.VariableValue)} = {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total - dMinimumValueApplied)} (Added {FormCurrency(dMinimumValueApplied)} to achieve minimum value of {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)})"
                            Else
                                sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} at {sExtraCharges}{FormCurrency(typTempConsignment.ExtraChargeLines(i).Rate)} = {FormCurrency(CalculatedTotal)} (Added {FormCurrency(dMinimumValueApplied)} to achieve minimum value of {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)})"
                            End If
                        Else
                            ' A total that differs without any minimum comes from
                            ' fixed-plus-variable pricing or from a manual override.
                            If typPriceSearch.FixedValue <> 0 And typTempConsignment.ExtraChargeLines(i).Override <> YesNoType.Yes Then
                                sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} at Fixed amt {FormCurrency(typPriceSearch.FixedValue)} + {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} x {sExtraCharges}{FormCurrency(typPriceSearch.VariableValue)} = {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)})"
                            Else
                                sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} at {sExtraCharges}{FormCurrency(typTempConsignment.ExtraChargeLines(i).Rate)} = {FormCurrency(CalculatedTotal)} (Overridden with {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)})"
                            End If
                        End If
                    Else
                        sCalcAndTotal = $"Qty {FormQty(typTempConsignment.ExtraChargeLines(i).Quantity)} of {sChargeDescription} at {sExtraCharges}{FormCurrency(typTempConsignment.ExtraChargeLines(i).Rate)} = {FormCurrency(typTempConsignment.ExtraChargeLines(i).Total)}"
                    End If
                End If
                ' A missing pricing code takes precedence over a failed price search in the
                ' suffix.
                If tbHadError Then
                    sCalcAndTotal &= " (* Pricing Code not found)"
                ElseIf typTempConsignment.ExtraChargeLines(i)._PricedOK = YesNoType.No Then
                    If typTempConsignment.ExtraChargeLines(i).Override = YesNoType.Yes Then
                        sCalcAndTotal &= " (* Pricing not found, manually overridden)"
                    ElseIf typTempConsignment.ExtraChargeLines(i)._PricingFailMsg = String.Empty Then
                        sCalcAndTotal &= " (* Pricing not found)"
                    Else
                        sCalcAndTotal &= " (* Pricing not found using "
                        sCalcAndTotal &= typTempConsignment.ExtraChargeLines(i)._PricingFailMsg
                        sCalcAndTotal &= ")"
                    End If
                End If
                ' Written to the extra-charge trail unless the branch wrote its own text.
                If bPriceMessageAdded Then typConsignment.ExtraChargeCalcDescription.AppendLine(sCalcAndTotal)
                If bAddSurcharge Then typConsignment.ConsignmentCalcDescription.AppendLine(sCalcAndTotal)
            Next

            ' Example: a minimum FixedAmount of 80 against onforwarding charges of 55 turns this
            ' line into a single top-up of 25. When the charges already reach the minimum, the
            ' line is zeroed and its ChargeID set to 0, so the final filter removes it.
            If iHandUnload >= 0 Then
                With typTempConsignment.ExtraChargeLines(iHandUnload)
                    If .FixedAmount > dOnForwardingLevy Then
                        Dim dAdditional As Double = .FixedAmount - dOnForwardingLevy
                        .Quantity = 1
                        .Rate = dAdditional
                        .Total = dAdditional
                        typConsignment.ExtraChargeCalcDescription.AppendLine("Adding " & FormCurrency(dAdditional) & " to the Onforwarding Subtotal of " & FormCurrency(dOnForwardingLevy) & " to achieve Onforwarding minimum of " & FormCurrency(.FixedAmount))
                        If ._ApplyFuelLevy = YesNoType.Yes Then
                            dOnForwardingLevySubTotal += .Total
                        End If
                    Else
                        typConsignment.ExtraChargeCalcDescription.AppendLine("(Onforwarding minimum of " & FormCurrency(.FixedAmount) & " exceeded)")
                        .Quantity = 0
                        .Total = 0
                        .ChargeID = 0
                    End If
                End With
            End If

            ' Runs after the onforwarding top-up, so a fuel-levy-flagged top-up is in the
            ' percentage base. Without the consignment's oversize flag, the line is zeroed and its
            ' override cleared.
            If iOnForwardingIndex >= 0 Then
                With typTempConsignment.ExtraChargeLines(iOnForwardingIndex)
                    If typConsignment.IsOversizeLoad = YesNoType.No Then
                        .Quantity = 0
                        .Total = 0
                        dPalletOverhangRate = Nothing
                        .Override = YesNoType.No
                    Else
                        Dim sharedOnFwdExtraCharge As clsNewPricingCodeVariables = lstAssocPrcCodes.Where(Function(x) x.eInternalPricingEnum = enumInternalPricingCode.OversizeLoad).FirstOrDefault()
                        ' A percentage unless a shared OversizeLoad pricing code exists whose unit
                        ' type is not %. For example, a subtotal of 500 and fuel-levy charges of
                        ' 100 at a rate of 10 give 60; in the other case the amount is quantity
                        ' times rate.
                        If sharedOnFwdExtraCharge Is Nothing OrElse sharedOnFwdExtraCharge.UnitValueDataType.ToString = "%" Then
                            dPalletOverhangRate = (typConsignment.SubTotal + dOnForwardingLevySubTotal) * (.Rate * 0.01)
                        Else
                            dPalletOverhangRate = .Quantity * .Rate
                        End If

                        ' Overridden lines keep their total; the description then shows the
                        ' computed amount next to the override.
                        If .Override = YesNoType.No Then
                            'Make it at least one to show the "Rate" that would apply if only 1 of the extra charge was needed
                            .Quantity = 1
                            .Total = dPalletOverhangRate
                        End If
                    End If

                    dNewExtraChargeTotal = .Total
                    dNewExtraChargeRate = .Rate

                    sChargeDescription = .Description
                    If sChargeDescription = "" Then sChargeDescription = ._ChargeCode
                    If .Override = YesNoType.No Then
                        typConsignment.ExtraChargeCalcDescription.AppendLine(sChargeDescription & " at " & FormQty(dNewExtraChargeRate) & "% of Sub Total " & FormCurrency(typConsignment.SubTotal) & " and Extra Charges " & FormCurrency(dOnForwardingLevySubTotal) & " = " & FormCurrency(dNewExtraChargeTotal))
                    Else
                        typConsignment.ExtraChargeCalcDescription.AppendLine(sChargeDescription & " at " & FormQty(dNewExtraChargeRate) & "% of Sub Total " & FormCurrency(typConsignment.SubTotal) & " and Extra Charges " & FormCurrency(dOnForwardingLevySubTotal) & " = " & FormCurrency(dPalletOverhangRate) & " (Overridden with " & FormCurrency(dNewExtraChargeTotal) & ")")
                    End If
                    ' Added here because the loop skipped this line with Continue For.
                    dFuelLevySubTotal += .Total
                    If ._ApplyFuelLevy = YesNoType.Yes Then
                        dOnForwardingLevySubTotal += .Total
                    End If
                End With
            End If
            ' Extra charges are the running subtotal, and the total is the rounded sum of SubTotal
            ' and extra charges.
            typTempConsignment.ExtraCharges = dFuelLevySubTotal
            typTempConsignment.Total = gcmlFunction.RoundNumber((typTempConsignment.SubTotal + typTempConsignment.ExtraCharges), -1)

            If bPalletPricesMissing Then
                typConsignment.ExtraChargeCalcDescription.AppendLine($"* No values found in  Check values or Pricing Code")
            End If

            ' A pallet overhang charge replaces everything. The subtotal is zeroed and flagged as
            ' overridden, and the charge's total becomes ExtraCharges and Total. All other
            ' extra-charge lines are removed, the trail is rewritten, and every consignment line
            ' is zeroed and marked as priced.
            If iOnForwardingLevyIdx > -1 Then
                typConsignment.SubTotal = 0
                typConsignment._ChargeOverrideSubtotal = YesNoType.Yes
                typConsignment.ExtraCharges = typConsignment.ExtraChargeLines(iOnForwardingLevyIdx).Total
                typConsignment.Total = gcmlFunction.RoundNumber((typConsignment.SubTotal + typConsignment.ExtraCharges), -1)
                Dim lstCharges As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                ' Removing from the end keeps the indices of the lines not yet visited, including
                ' iOnForwardingLevyIdx, valid.
                For iRemove As Integer = lstCharges.Count - 1 To 0 Step -1
                    If iRemove <> iOnForwardingLevyIdx Then
                        lstCharges.RemoveAt(iRemove)
                    End If
                Next
                typConsignment.ExtraChargeLines = lstCharges.ToArray
                ' The kept line is now the only one, at index 0.
                iOnForwardingLevyIdx = 0
                typConsignment.ConsignmentCalcDescription.AppendLine($"{typConsignment.ExtraChargeLines(iOnForwardingLevyIdx).Description} only = {FormCurrency(typConsignment.ExtraCharges)}")
                typConsignment.ExtraChargeCalcDescription.Clear()
                typConsignment.ExtraChargeCalcDescription.AppendLine($"{typConsignment.ExtraChargeLines(iOnForwardingLevyIdx).Description} only = {FormCurrency(typConsignment.ExtraCharges)} (overrides all other charges)")
                ' Reports the minimum recorded by the per-cubic-metre rate calculation in the
                ' excess-weight branch.
                Dim dLevyMinimumTaken As Decimal = typConsignment.ExtraChargeLines(iOnForwardingLevyIdx)._MinimumValueAmountApplied
                If dLevyMinimumTaken > Decimal.Zero Then
                    typConsignment.ExtraChargeCalcDescription.AppendLine("(Minimum value of " & FormCurrency(dLevyMinimumTaken) & " applied for " & typConsignment.ExtraChargeLines(iOnForwardingLevyIdx).Description & ")")
                End If
                ' Marked as priced even if other charges had failed, since they have been removed.
                typConsignment.ExtraChargesPricedOK = YesNoType.Yes

                'Remove all line values
                For Each typLine In typConsignment.ConsignmentLines
                    typLine.PricedOK = YesNoType.Yes
                    typLine.LineTotal = 0
                Next
            End If

            ' An extra-charge failure also marks the whole consignment as not priced; this step
            ' only lowers the flag.
            If typConsignment.ExtraChargesPricedOK = YesNoType.No Then
                typConsignment.PricedOK = YesNoType.No
            End If

            ' Drops every line with ChargeID 0: lines skipped at the top of the loop and an
            ' onforwarding minimum that was already met.
            Dim lstECValidCharges As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
            Dim lstValidECCharges As List(Of cls_TMS_ConsignmentExtraCharges) = lstECValidCharges.Where(Function(x) x.ChargeID > 0).ToList
            typConsignment.ExtraChargeLines = lstValidECCharges.ToArray

            CalcAndDescribeExtraCharges = True
        Catch ex As Exception
            ' Errors are reported to the connection's handler together with this method's name,
            ' and the function result stays False.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
