' Prices every consignment line by its chargeable commodity. Each line is run against a list made
' of the main pricing code and any add-on pricing codes. For the current pricing code, the line's
' price goes into the per-line commodity detail and into the running totals in _typCalc. Every
' other code in the list that prices the line to a non-zero total becomes an extra charge line on
' the consignment. A dictionary keyed by search pricing code ID lets later lines build up quantity
' and total on the same extra charge. Lines with no chargeable commodity are charged by the larger
' of dead and cubic weight, and they leave the consignment marked as not priced OK.
Imports DBConnector
Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' Returns True once every line has been processed; on any exception the error handler runs and
    ''' the function falls through to its default of False. typLineChargeDetail is filled per line
    ''' index, both through _CommodityDetail and through _ExtraChargeDetails.
    ''' </summary>
    Private Function CalculateProductCharges(ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                   ByRef sErrorMessage As String, ByVal typMainPricingCode As clsNewPricingCodeVariables) As Boolean

        Try
            Dim typSearch As New LANTAVIA.Entities.cls_PricingSearch
            Dim typTempSearch As LANTAVIA.Entities.cls_PricingSearch
            Dim e_QtyReturned As LANTAVIA.Enums.enumOverallWeightCalulationType
            Dim decChargeQty As Decimal
            Dim clsChargeCommodity As LANTAVIA.Entities.cls_TMS_ConsignmentLine
            Dim typCollectiveCommodity As cls_ConsignmentLineCommodityChargeDetail = Nothing
            Dim clsTempCollectiveCommodity As cls_ConsignmentLineCommodityChargeDetail = Nothing
            Dim lngPrevChargeableCommodityID As Long
            Dim bPrevChargeableCommodityIDExists As Boolean
            Dim bUseExtraLineTotal As Boolean
            Dim lngExtraChargeLineNumber As Integer
            Dim dblExtraLineTotal As Decimal
            ' Results for the code held here are stored as the line's own commodity price; every
            ' other code in glColPricingCodes is handled as an add-on extra charge.
            Dim typCurPricingCode As clsNewPricingCodeVariables = typMainPricingCode
            Dim glColPricingCodes As List(Of clsNewPricingCodeVariables) =
                New List(Of clsNewPricingCodeVariables)
            Dim typAddOnPricingCode As clsNewPricingCodeVariables
            ' Holds, for each search pricing code ID, the first extra charge line written for it,
            ' so that later lines priced by the same add-on code can add onto that line's quantity
            ' and total.
            Dim dctAddedExtraCharges As New Dictionary(Of Long, LANTAVIA.Entities.cls_TMS_ConsignmentExtraCharges)
            ' The main code is added first, then only those associated codes flagged
            ' PRCADDONPRICINGCODE; any other associated codes are not priced here.
            glColPricingCodes.Add(typMainPricingCode)
            For Each typAddOnPricingCode In _glAssocPrcCodes
                If typAddOnPricingCode.eInternalPricingEnum = LANTAVIA.Enums.enumInternalPricingCode.PRCADDONPRICINGCODE Then
                    glColPricingCodes.Add(typAddOnPricingCode)
                End If
            Next
            If _typSecondPrcCode IsNot Nothing Then
                typCurPricingCode = _typSecondPrcCode
            End If
            ' Both lists are emptied before any line is processed so nothing carries over from an
            ' earlier call on this instance.
            _glWeightBasedProducts.Clear()
            _glWeightBasedLines.Clear()
            ' Worked out once for the whole consignment using the main code; later it decides
            ' whether lines add cubic or dead weight to TotalWeight under
            ' Assign_Weight_To_Suburbs_Commodities.
            e_QtyReturned = GetOverallWeightType(typConsignment, typMainPricingCode, -1)

            With typConsignment
                .SetLineQuoteValues()
                For i As Integer = 0 To .ConsignmentLines.Length - 1
                    clsChargeCommodity = .ConsignmentLines(i)
                    ' If the line's alternative unit of measure points at a commodity, and the
                    ' line's commodity differs from the parameter lookup for that commodity, the
                    ' line is switched to the alternative unit's commodity before its chargeable
                    ' commodity is resolved.
                    Dim lngAltUOMCommodityID As Long = clsProdAltUOM.GetProdAltUOM(clsChargeCommodity.ProdAltUOMID, _typConnection).CommodityID
                    If lngAltUOMCommodityID > 0 Then
                        If clsChargeCommodity.CommodityID <> clsParamVar.GetNumericValue(_typConnection, "COMMODITY", LANTAVIA.Enums.ReturnTypes.ID, CStr(lngAltUOMCommodityID), LANTAVIA.Enums.ReturnTypes.NumField1, False, False) Then
                            clsChargeCommodity.CommodityID = lngAltUOMCommodityID
                        End If
                    End If
                    ' The previous line's chargeable commodity ID is kept. This lets
                    ' bPrevChargeableCommodityIDExists become True when this line's chargeable
                    ' commodity differs from the one before it (e.g. IDs 5, 5, 7 give False then
                    ' True). The flag is only recomputed once a previous ID above zero exists.
                    If Not typCollectiveCommodity Is Nothing Then
                        lngPrevChargeableCommodityID = typCollectiveCommodity.ChargeableCommodityID
                    End If
                    typCollectiveCommodity = clsCommodityFunction.GetChargeableCommodity(clsChargeCommodity.CommodityID, clsChargeCommodity._CommodityCode,
                                                                                         _typConnection, _typCommodityVar)
                    If lngPrevChargeableCommodityID > 0 Then
                        bPrevChargeableCommodityIDExists = (typCollectiveCommodity.ChargeableCommodityID <> lngPrevChargeableCommodityID)
                    End If
                    ' Descriptions are set up for every line except one whose dimensions were
                    ' exceeded while exceeding dimensions causes an exception.
                    If _bExceedDimensionsCausesException = False Or clsChargeCommodity._DimensionsExceeded <> LANTAVIA.Enums.YesNoType.Yes Then
                        'we don't need the line quote descriptions to change depending on the pricing code
                        clsTransportPricingCommon.InitialisePricingLineDescriptions(typConsignment, i, _typCommodityVar, _typConnection)
                    End If

                    Dim typAddPricingCode As clsNewPricingCodeVariables

                    ' Dangerous goods weight and cubic are added for every flagged line, whether
                    ' or not it has a chargeable commodity.
                    If clsChargeCommodity.DGFreightFlag = LANTAVIA.Enums.YesNoType.Yes Then
                        _typCalc.TotalDangerousGoodsWeight += clsChargeCommodity.Metrics.Weight
                        _typCalc.TotalDangerousGoodsCubic += clsChargeCommodity.Metrics.Cubic
                    End If

                    If typCollectiveCommodity.ChargeableCommodityID > 0 Then
                        ' The charge quantity is worked out once per line with the current code
                        ' and reused for every code in the list.
                        decChargeQty = GetCommodityChargeQty(typConsignment, i, typCollectiveCommodity, typCurPricingCode)
                        For Each typAddPricingCode In glColPricingCodes
                            typSearch = typAddPricingCode.AssignValuesToPricingCode(typConsignment, i)
                            typAddPricingCode.SetPricingTableID(LANTAVIA.Enums.enumPricingTableType.COMMODITY_CODE, typCollectiveCommodity.ChargeableCommodityID)
                            typAddPricingCode.AssignToPricingSearch(typSearch, LANTAVIA.Enums.enumPricingTableType.NONE)
                            ' The break quantity lookup works on a clone, so the original search
                            ' still holds PricingTableID_1, which is copied back after a
                            ' successful lookup.
                            typTempSearch = CType(typSearch.Clone, LANTAVIA.Entities.cls_PricingSearch)
                            ' When the break lookup fails, only the current code records an empty
                            ' commodity detail and snapshot for the line; a failing add-on code is
                            ' simply skipped for this line.
                            If GetPricingBreakQty(_eOverallMethod, typConsignment, i, typAddPricingCode, typTempSearch, decChargeQty, typAddPricingCode) <> LANTAVIA.Enums.TrueFalseErrorType.Succeeded Then
                                If typAddPricingCode Is typCurPricingCode Then
                                    typLineChargeDetail._CommodityDetail(i) = New cls_ConsignmentLineCommodityChargeDetail
                                    clsTempCollectiveCommodity = typCollectiveCommodity.Clone()
                                End If
                            Else
                                Dim bUseMinQty As Boolean = False
                                typTempSearch.PricingTableID_1 = typSearch.PricingTableID_1
                                ' A line that exceeded dimensions, while that causes an exception,
                                ' gets a zero total without any price lookup.
                                If _bExceedDimensionsCausesException = True And clsChargeCommodity._DimensionsExceeded = LANTAVIA.Enums.YesNoType.Yes Then
                                    typCollectiveCommodity.LineTotal = 0D
                                Else
                                    Dim bAddOnPrcCode As Boolean = False
                                    If typAddPricingCode IsNot typCurPricingCode Then
                                        bAddOnPrcCode = True
                                    End If
                                    typCollectiveCommodity.LineTotal =
                                    GetCommodityPrice(typConsignment, i, typAddPricingCode, typTempSearch, decChargeQty,
                                    sErrorMessage, typCollectiveCommodity.ChargeableCommodityCode, bUseMinQty, typAddPricingCode, bAddOnPrcCode)
                                End If

                                ' Rate and fixed amount come from the search as the pricing lookup
                                ' left it.
                                typCollectiveCommodity.ChargeRate = CDec(typTempSearch.VariableValue)
                                typCollectiveCommodity.ChargeFixedAmt = CDec(typTempSearch.FixedValue)
                                ' When a minimum was applied, the search minimum is recorded. For
                                ' commodity-level pricing with bApplyQtyToMinimum, it is
                                ' multiplied by the item count and replaces the line total; e.g. a
                                ' minimum of 12.50 with 4 items gives 50.00.
                                If bUseMinQty Then
                                    typCollectiveCommodity.MinChargeAmt = CDec(typTempSearch.MinimumValue)
                                    If _typCalc.bApplyQtyToMinimum = True AndAlso _eOverallMethod = LANTAVIA.Enums.enumConOverallPricingMethod.Commodity_level Then
                                        typCollectiveCommodity.MinChargeAmt = CDec(typTempSearch.MinimumValue * CDbl(clsChargeCommodity.Metrics.Items))
                                        typCollectiveCommodity.LineTotal = typCollectiveCommodity.MinChargeAmt
                                    End If
                                Else
                                    typCollectiveCommodity.MinChargeAmt = 0D
                                End If

                                ' The same typCollectiveCommodity object is reused for every code
                                ' in the loop, so the current code's result is cloned into the
                                ' line detail before any add-on code overwrites its LineTotal.
                                If typAddPricingCode Is typCurPricingCode Then
                                    typCollectiveCommodity.ChargeQty = decChargeQty
                                    _typCalc.TotalCommodityPrice += typCollectiveCommodity.LineTotal
                                    'keep hold of weight and cubic for on forwarding
                                    _typCalc.TotalWeight_Onforwarding += clsChargeCommodity.Metrics.Weight
                                    _typCalc.TotalCubic_Onforwarding += clsChargeCommodity.Metrics.Cubic
                                    'this was previously only populated when exceeding dimensions causes exception, now it is always populated
                                    'Add On pricing and cubic
                                    _typCalc.TotalWeight_Commodity += clsChargeCommodity.Metrics.Weight
                                    _typCalc.TotalCubic_Commodity += clsChargeCommodity.Metrics.Cubic
                                    typLineChargeDetail._CommodityDetail(i) = typCollectiveCommodity.Clone()
                                    Dim decConvToUse As Decimal = GetCubicConversionUnit(typConsignment, i, typMainPricingCode)
                                    ' Under Assign_Weight_To_Suburbs_Commodities, the
                                    ' consignment-wide weight type decides between cubic weight
                                    ' and dead weight. Otherwise each line adds whichever is
                                    ' larger; e.g. conversion 250 × cubic 0.2 = 50 against weight
                                    ' 40 adds 50.
                                    If _eOverallMethod = LANTAVIA.Enums.enumConOverallPricingMethod.Assign_Weight_To_Suburbs_Commodities Then
                                        If e_QtyReturned = LANTAVIA.Enums.enumOverallWeightCalulationType.Cubic_calculation Then
                                            _typCalc.TotalWeight += (decConvToUse * clsChargeCommodity.Metrics.Cubic)
                                        Else
                                            _typCalc.TotalWeight += clsChargeCommodity.Metrics.Weight
                                        End If
                                    Else
                                        If (decConvToUse * clsChargeCommodity.Metrics.Cubic) > clsChargeCommodity.Metrics.Weight Then
                                            _typCalc.TotalWeight += (decConvToUse * clsChargeCommodity.Metrics.Cubic)
                                        Else
                                            _typCalc.TotalWeight += clsChargeCommodity.Metrics.Weight
                                        End If
                                    End If

                                    ' This snapshot feeds the line's LineTotal below, so add-on
                                    ' prices never change the commodity line's own total.
                                    clsTempCollectiveCommodity = typCollectiveCommodity.Clone()
                                Else
                                    ' Add-on codes that price the line at zero create no extra
                                    ' charge.
                                    If typCollectiveCommodity.LineTotal <> 0 Then
                                        'USE ADD ON QTY SRCH QTY
                                        Dim decSrchQty As Decimal = CDec(typTempSearch.SearchQuantity)
                                        ' There are three cases. If this code already has an extra
                                        ' charge and pricing is commodity level, or the chargeable
                                        ' commodity changed, the existing quantity and total are
                                        ' added to this line's. If it exists otherwise, the
                                        ' existing quantity is reused and the total is recomputed
                                        ' as fixed value plus quantity × rate. If it is new, the
                                        ' line total is used as it stands.
                                        If dctAddedExtraCharges.ContainsKey(typTempSearch.PricingCodeID) AndAlso ((_eOverallMethod = LANTAVIA.Enums.enumConOverallPricingMethod.Commodity_level) OrElse bPrevChargeableCommodityIDExists) Then
                                            decSrchQty += dctAddedExtraCharges.Item(typTempSearch.PricingCodeID)._CalcQuantity
                                            dblExtraLineTotal = dctAddedExtraCharges.Item(typTempSearch.PricingCodeID).Total + CDbl(typCollectiveCommodity.LineTotal)
                                            bUseExtraLineTotal = True
                                        ElseIf dctAddedExtraCharges.ContainsKey(typTempSearch.PricingCodeID) Then
                                            decSrchQty = dctAddedExtraCharges.Item(typTempSearch.PricingCodeID)._CalcQuantity
                                            dblExtraLineTotal = gcmlFunction.RoundNumber(typTempSearch.FixedValue + gcmlFunction.RoundNumber(CDbl(decSrchQty) * typTempSearch.VariableValue, -1), -1)
                                        Else
                                            dblExtraLineTotal = typCollectiveCommodity.LineTotal
                                        End If

                                        ' Per-line add-on detail is grouped by the pricing code's
                                        ' own ID, while dctAddedExtraCharges is keyed by the
                                        ' search's PricingCodeID.
                                        If typLineChargeDetail._ExtraChargeDetails.ContainsKey(typAddPricingCode.prmPricingCode.ID) = False Then
                                            typLineChargeDetail._ExtraChargeDetails.Add(typAddPricingCode.prmPricingCode.ID,
                                                                        New Dictionary(Of Integer, cls_ConsignmentLineCommodityChargeDetail))
                                        End If
                                        ' When the extra charge is found or added,
                                        ' lngExtraChargeLineNumber is used as the index of the
                                        ' consignment extra charge line to update.
                                        If clsTransportPricingCommon.EnsureExtraChargeAdded(_typConnection,
                                       typConsignment, typAddPricingCode, typTempSearch, decSrchQty, lngExtraChargeLineNumber, True) = True Then
                                            typConsignment.ExtraChargeLines(lngExtraChargeLineNumber)._ChargeRequired = True
                                            ' Extra charge lines marked as overridden keep their
                                            ' quantity, rate and total. They are still flagged as
                                            ' required, and they still get the pricing message
                                            ' appended.
                                            If typConsignment.ExtraChargeLines(lngExtraChargeLineNumber).Override = LANTAVIA.Enums.YesNoType.No Then
                                                typConsignment.ExtraChargeLines(lngExtraChargeLineNumber).Quantity = 1
                                                ' The calculated quantity is the search quantity
                                                ' plus this line's charge quantity, while the
                                                ' visible Quantity is set to 1.
                                                typConsignment.ExtraChargeLines(lngExtraChargeLineNumber)._CalcQuantity = decSrchQty + decChargeQty
                                                ' The rate is left alone when totals are being
                                                ' accumulated onto a line whose rate is already 0.
                                                ' Otherwise it is 0 when the search has a fixed
                                                ' value, or else it is the line's charge rate.
                                                If Not (bUseExtraLineTotal = True And typConsignment.ExtraChargeLines(lngExtraChargeLineNumber).Rate = 0) Then
                                                    If typTempSearch.FixedValue <> 0 Then
                                                        typConsignment.ExtraChargeLines(lngExtraChargeLineNumber).Rate = 0
                                                    Else
                                                        typConsignment.ExtraChargeLines(lngExtraChargeLineNumber).Rate = typCollectiveCommodity.ChargeRate
                                                    End If
                                                End If
                                                typConsignment.ExtraChargeLines(lngExtraChargeLineNumber).Total = dblExtraLineTotal
                                            End If
                                            typConsignment.ExtraChargeLines(lngExtraChargeLineNumber)._PriceMessage.Append(typTempSearch.PricingResultDescription)
                                            ' Only the first line priced by a code registers that
                                            ' code's extra charge line; later lines find and reuse
                                            ' it.
                                            If dctAddedExtraCharges.ContainsKey(typTempSearch.PricingCodeID) = False Then
                                                dctAddedExtraCharges.Add(typTempSearch.PricingCodeID,
                                                                         typConsignment.ExtraChargeLines(lngExtraChargeLineNumber))
                                            End If
                                            typLineChargeDetail._ExtraChargeDetails.Item(typAddPricingCode.prmPricingCode.ID).Add(i, typCollectiveCommodity.Clone())
                                        End If

                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' A line with no chargeable commodity stores the detail object itself, not
                        ' a clone, together with the cubic conversion unit used for it.
                        Dim decConvToUse As Decimal = GetCubicConversionUnit(typConsignment, i, typMainPricingCode)
                        typCollectiveCommodity.CubicConversionUnit = decConvToUse
                        typLineChargeDetail._CommodityDetail(i) = typCollectiveCommodity
                        ' Cubic weight is charged when it exceeds dead weight. The exception is
                        ' Assign_Weight_To_Suburbs_Commodities with a non-cubic overall weight
                        ' type, where dead weight is always used.
                        If (decConvToUse * clsChargeCommodity.Metrics.Cubic) > clsChargeCommodity.Metrics.Weight _
                            AndAlso (_eOverallMethod <> LANTAVIA.Enums.enumConOverallPricingMethod.Assign_Weight_To_Suburbs_Commodities Or e_QtyReturned = LANTAVIA.Enums.enumOverallWeightCalulationType.Cubic_calculation) Then
                            _typCalc.TotalWeight += (decConvToUse * clsChargeCommodity.Metrics.Cubic)
                            _typCalc.TotalCubic += clsChargeCommodity.Metrics.Cubic
                            'keep hold of weight and cubic for on forwarding
                            _typCalc.TotalWeight_Onforwarding += (decConvToUse * clsChargeCommodity.Metrics.Cubic)
                            _typCalc.TotalCubic_Onforwarding += clsChargeCommodity.Metrics.Cubic
                            ' The line detail records that this line was charged by cubic weight.
                            typLineChargeDetail._ChargingByCubicWeight = True
                            clsChargeCommodity.CubicWeight = CDec(decConvToUse * clsChargeCommodity.Metrics.Cubic)
                        Else
                            _typCalc.TotalWeight += clsChargeCommodity.Metrics.Weight
                            _typCalc.TotalCubic += clsChargeCommodity.Metrics.Cubic
                            'keep hold of weight and cubic for on forwarding
                            _typCalc.TotalWeight_Onforwarding += clsChargeCommodity.Metrics.Weight
                            _typCalc.TotalCubic_Onforwarding += clsChargeCommodity.Metrics.Cubic
                            'Always populate cubic weight from pricing default EXTRA_DETAILS.ALWAYS_POPULATE_CUBIC_WEIGHT
                            If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                clsChargeCommodity.CubicWeight = CDec(decConvToUse * clsChargeCommodity.Metrics.Cubic)
                            Else
                                clsChargeCommodity.CubicWeight = CDec(clsChargeCommodity.Metrics.Weight)
                            End If
                        End If
                        ' Any line without a chargeable commodity leaves the whole consignment not
                        ' priced OK.
                        typConsignment.PricedOK = LANTAVIA.Enums.YesNoType.No
                        clsTempCollectiveCommodity = typCollectiveCommodity.Clone()
                    End If

                    ' The line total comes from the snapshot of the current code's result, or of
                    ' the empty detail written when its break lookup failed.
                    clsChargeCommodity.LineTotal = CDbl(clsTempCollectiveCommodity.LineTotal)
                    clsChargeCommodity = Nothing

                    ' If a line fails the sender/receiver defaults check, the consignment is
                    ' marked as not priced OK; inside the With block both assignments set the same
                    ' property.
                    If clsTransportPricingCommon.SenderReceiverDefaultsCheck(_typSRDefaults, .ConsignmentLines(i), _typConnection) = False Then
                        .PricedOK = LANTAVIA.Enums.YesNoType.No '---requires resetting based on Sender/Receiver defaults
                        typConsignment.PricedOK = LANTAVIA.Enums.YesNoType.No
                    End If
                Next
            End With

            Return True

        Catch ex As Exception
            ' Errors go to the connection's handler with this method's name; sErrorMessage is not
            ' set here, and the function returns False.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
