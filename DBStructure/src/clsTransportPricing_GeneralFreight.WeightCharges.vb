' Prices the weight or volume part of a consignment for the lines that are not already charged by
' a chargeable commodity or as a pallet. A first pass, chosen by _eOverallMethod, sets each such
' line's charged weight to either its actual weight or its cubic volume times a conversion unit,
' and totals the charged weight and the cubic. A second pass runs a rate search for the main
' pricing code and for each associated code flagged for weight pricing. It then prices each
' remaining line per cubic metre, per item at its weight break, or per weight unit, sharing fixed
' values and minimum shortfalls by ratio. Main-code results become line totals and
' _typCalc.TotalWeightPrice, and associated-code results become extra charge lines.
Imports LANTAVIA.Entities.cls_TMS_ConsignmentLine
Imports LANTAVIA
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary

Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' Line charges go onto the consignment lines, and associated-code charges go onto its
    ''' ExtraChargeLines. typMainPricingCode is changed along the way: values are assigned to it,
    ''' its calculation method table ID is set and LastPricingSearch is stored on it. Every line
    ''' that gets priced is read back through typLineChargeDetail._CommodityDetail.Item(iLine), so
    ''' an entry is expected for each one. sErrorMessage is only handed on to
    ''' SetConsignmentLinesFailedWeightPricing. Any exception is reported through the connection's
    ''' handler and is not rethrown, so callers get back whatever partial state existed at that
    ''' point.
    ''' </summary>
    Private Sub CalculateWeightCharges(ByRef typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_TMSPricingLineChargeDetail, ByVal typMainPricingCode As clsNewPricingCodeVariables)
        'attempt to calculate the weight charges for this line
        Dim bLineContainsCube As Boolean
        ' Filled by GetPricingTableID in the itemisation check before the searches, and used only
        ' to see whether an itemisation ID is already set.
        Dim lPricingItemID As Long
        ' The charged quantity for the current line after max-quantity capping: a weight (in
        ' tonnes when configured) for the weight method, and a cubic volume for the cubic and
        ' weight-break methods. Both are declared for the whole call, so a pass that does not set
        ' them reads whatever the previous line or code left behind.
        Dim decMinPricedItemsWeight As Decimal
        Dim decMinPricedItems As Decimal
        ' Set only while the main code is in the BY_WEIGHT_BREAK branch. Associated codes read the
        ' value the main pass left behind. Until it is set it is zero, so cubic weight can never
        ' exceed actual weight in their test.
        Dim decCubicConversionRate As Decimal
        ' Used as the index into typConsignment.ExtraChargeLines once EnsureExtraChargeAdded has
        ' succeeded for an associated pricing code.
        Dim iExtraLine As Integer
        ' Set when a WEIGHT_BY_ITEM surcharge is accumulated across lines, and never cleared
        ' during the call. While it is True, an existing extra charge rate of zero is left as zero
        ' instead of being overwritten.
        Dim bCumulativeSurchargeApplied As Boolean
        Try
            ' Reset before the early exit below, so a consignment whose lines are all charged
            ' elsewhere reports a weight price of zero.
            _typCalc.TotalWeightPrice = 0
            ' Counts the lines already charged by a commodity ID or as a pallet. For example, with
            ' three lines of which one is a pallet, the count is 1 and iPricedLines below becomes
            ' 2.
            Dim iChargeableCount As Integer = (From x In typLineChargeDetail._CommodityDetail Where x.Value.ChargeableCommodityID > 0 Or x.Value.ChargedAsPallet).ToList.Count
            ' When every line is charged elsewhere there is nothing to price here. Nothing else is
            ' touched, including the consignment's PricedOK at the end.
            If iChargeableCount = typConsignment.ConsignmentLines.Count Then Exit Sub
            ' Only used to decide whether the "Portion by ratio" text is written. A share is only
            ' worth describing when more than one line is priced here.
            Dim iPricedLines As Integer = typConsignment.ConsignmentLines.Count - iChargeableCount
            Dim decWeightChargeQty As Decimal = 0
            Dim decTotalCubic As Decimal = 0
            Dim bUseOverallWeight As Boolean = False
            'if not set up to use item based pricing, we will use the consignment lines
            Dim typMainItemLines As New Dictionary(Of Integer, cls_TMS_ConsignmentLine)
            ' The lines that the current pricing code prices in the second pass. For the main code
            ' this becomes the same dictionary object as typMainItemLines; for each associated
            ' code it is rebuilt from that code's extra charge details.
            Dim loadChargeLines As New Dictionary(Of Integer, cls_TMS_ConsignmentLine)
            'list of pricing codes to consider using main pricing code and any associated codes
            Dim lstPricingCodes As New List(Of clsNewPricingCodeVariables)
            ' Maps an associated pricing code ID to its extra charge line. This lets later lines
            ' for the same code add to, or re-price, one extra charge line instead of creating
            ' another.
            Dim colSurcharges As New Dictionary(Of Long, cls_TMS_ConsignmentExtraCharges)
            ' Only ever used as the display figure in descriptions, divided by 1000 when tonnes
            ' are in use. The charged weights themselves stay in the base unit.
            Dim rChargeWeight As Decimal = 0
            Dim result As System.Text.StringBuilder
            Dim eTrueFalseError As TrueFalseErrorType
            Dim bHasItemBasedBreaks As Boolean
            Dim eCalcMethod As ePricingCalculationMethod
            Dim typWeightSrch As cls_PricingSearch
            Dim sCumulativePriceString As String
            ' Running totals of the charged weight and charged cubic across lines. Capping and
            ' cumulative breaks use them to count the lines already priced. They are set once
            ' before the pricing-code loop and are not reset between codes.
            Dim decCumulativeWeight As Decimal
            Dim decCumulativeItems As Decimal
            ' A line is selected when it has no commodity detail entry, or when its entry has
            ' neither a chargeable commodity ID nor pallet charging. Lines charged either way are
            ' priced elsewhere.
            For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                If Not typLineChargeDetail._CommodityDetail.ContainsKey(iLine) OrElse Not (typLineChargeDetail._CommodityDetail.Item(iLine).ChargeableCommodityID > 0 Or typLineChargeDetail._CommodityDetail.Item(iLine).ChargedAsPallet) Then
                    typMainItemLines.Add(iLine, typConsignment.ConsignmentLines(iLine))
                End If
            Next
            'add the main pricing code to the list of pricing codes
            lstPricingCodes.Add(typMainPricingCode)
            'if there are associated pricing codes that are to be priced at weight level then add them to the list
            For Each typPricingCode As clsNewPricingCodeVariables In _glAssocPrcCodes

                ' Only associated codes whose internal pricing enum is APPLY_WEIGHT_PRICING join
                ' the list. They are added after the main code, so the main code's pass always
                ' runs first and sets values, such as decCubicConversionRate, that their passes
                ' read.
                If typPricingCode.eInternalPricingEnum = enumInternalPricingCode.APPLY_WEIGHT_PRICING Then
                    lstPricingCodes.Add(typPricingCode)
                End If

            Next

            'total all the weights and cubics to use for reciprocal calculations
            Select Case _eOverallMethod
                Case enumConOverallPricingMethod.CUBIC_RULES_BY_ITEM
                    'check total consignment cubic weight against the total consignment weight
                    If typConsignment.GetTotalCubic(-1) * GetCubicConversionUnit(typConsignment, 0, typMainPricingCode) > typConsignment.GetTotalWeight(Nothing, 0, -1) Then
                        bUseOverallWeight = True
                    End If
                    For Each iLine As Integer In typMainItemLines.Keys
                        Dim typLine As cls_TMS_ConsignmentLine = typMainItemLines.Item(iLine)
                        Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(iLine)
                        ' Each line's own conversion unit is stored on its detail. The second pass
                        ' and the descriptions read it back from there.
                        typCommodityDetail.CubicConversionUnit = GetCubicConversionUnit(typConsignment, iLine, typMainPricingCode)
                        If bUseOverallWeight Then
                            'cubic charge using rules by load
                            typCommodityDetail.ChargedWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                            ' Only the displayed figure is divided into tonnes; for example, 1250
                            ' becomes 1.25. ChargedWeight itself keeps the base unit.
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        Else
                            'cubic charge using rules by item
                            typCommodityDetail.ChargedWeight = typLine.Metrics.Weight
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(False, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        End If

                        ' When the ALWAYS_POPULATE_CUBIC_WEIGHT default is Yes, the line's
                        ' CubicWeight is the converted volume even when actual weight is charged.
                        ' Otherwise it mirrors the charged weight, falling back to the actual
                        ' weight when that comes out as zero.
                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                            typLine.CubicWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                        Else
                            typLine.CubicWeight = typCommodityDetail.ChargedWeight
                            If typLine.CubicWeight = 0 Then typLine.CubicWeight = typLine.Metrics.Weight
                        End If
                        ' A line with neither weight nor cubic gets a note, but is still added to
                        ' the totals below with zeros.
                        If typLine.Metrics.Weight <= 0 And typLine.Metrics.Cubic <= 0 Then
                            typLine.CalcDescription.AppendLine($"Metric details missing.")
                        End If


                        ' Adds onto whatever CubicWeight the consignment already holds; this
                        ' method does not zero it first. The BY_WEIGHT_BREAK pass later subtracts
                        ' each line's share and adds it back after recalculating.
                        typConsignment.CubicWeight += typLine.CubicWeight
                        decWeightChargeQty += typCommodityDetail.ChargedWeight 'add to the weight for this line
                        decTotalCubic += typLine.Metrics.Cubic
                        _bAnyWeightBasedItems = True
                        ' The main code takes its values from each line in turn, by line index.
                        typMainPricingCode.AssignValuesToPricingCode(typConsignment, CLng(iLine))                     'assign values to the pricing code object per line
                        bLineContainsCube = True
                    Next

                ' Each line chooses for itself between actual weight and converted volume. For
                ' example, 0.3 m3 at 250 per m3 gives 75, which beats 60 kg, so 75 is charged.
                ' bLineContainsCube stays False on this path.
                Case enumConOverallPricingMethod.ITEMCOUNT_BASE_NO_CUBIC

                    For Each iLine As Integer In typMainItemLines.Keys
                        Dim typLine As cls_TMS_ConsignmentLine = typMainItemLines.Item(iLine)
                        Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(iLine)
                        typCommodityDetail.CubicConversionUnit = GetCubicConversionUnit(typConsignment, iLine, typMainPricingCode)

                        If typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic > typLine.Metrics.Weight Then

                            typCommodityDetail.ChargedWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)

                        Else
                            typCommodityDetail.ChargedWeight = typLine.Metrics.Weight
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(False, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        End If
                        If typLine.Metrics.Weight <= 0 And typLine.Metrics.Cubic <= 0 Then
                            typLine.CalcDescription.AppendLine($"Metric details missing.")
                        End If

                        ' Unlike the CUBIC_RULES_BY_ITEM branch, a zero charged weight is not
                        ' replaced by the actual weight here.
                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                            typLine.CubicWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                        Else
                            typLine.CubicWeight = typCommodityDetail.ChargedWeight

                        End If
                        typConsignment.CubicWeight += typLine.CubicWeight
                        decWeightChargeQty += typCommodityDetail.ChargedWeight 'add to the weight for this line
                        decTotalCubic += typLine.Metrics.Cubic
                        _bAnyWeightBasedItems = True

                        ' Values are assigned to the main code only for lines whose detail has no
                        ' chargeable commodity ID.
                        If (From x In typLineChargeDetail._CommodityDetail Where x.Key = iLine AndAlso x.Value.ChargeableCommodityID > 0L).ToList.Count <= 0 Then
                            typMainPricingCode.AssignValuesToPricingCode(typConsignment, CLng(iLine))
                        End If
                    Next

                ' The weight-or-cubic choice is made per ConsignmentID group within the selected
                ' lines, but each line's charged figure comes from its own metrics. For example,
                ' cubic 0.4 plus 0.6 at 250 gives 250, which beats weights 100 plus 120, so both
                ' lines are charged at cubic weight: 100 and 150.
                Case enumConOverallPricingMethod.WEIGHT_OVERALL
                    'compare the total weight and total volume of the lines to decide between weight and cubic charging

                    For Each iLine As Integer In typMainItemLines.Keys
                        Dim typLine As cls_TMS_ConsignmentLine = typMainItemLines.Item(iLine)
                        Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(iLine)
                        typCommodityDetail.CubicConversionUnit = GetCubicConversionUnit(typConsignment, iLine, typMainPricingCode)
                        ' The group totals are summed from the lines' Weight and Cubic properties.
                        ' This line's conversion unit is then applied to the summed cubic.
                        Dim decLinesWeight As Decimal = CDec(typMainItemLines.Values.Where(Function(f1) f1.ConsignmentID = typLine.ConsignmentID).Sum(Function(f1) f1.Weight))
                        If CDec(typMainItemLines.Values.Where(Function(f1) f1.ConsignmentID = typLine.ConsignmentID).Sum(Function(f1) f1.Cubic)) * typCommodityDetail.CubicConversionUnit > decLinesWeight Then
                            typCommodityDetail.ChargedWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        Else
                            typCommodityDetail.ChargedWeight = typLine.Metrics.Weight
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(False, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        End If

                        If typLine.Metrics.Weight <= 0 And typLine.Metrics.Cubic <= 0 Then
                            typLine.CalcDescription.AppendLine($"Metric details missing.")
                        End If

                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                            typLine.CubicWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                        Else
                            typLine.CubicWeight = typCommodityDetail.ChargedWeight
                        End If

                        typConsignment.CubicWeight += typLine.CubicWeight
                        decWeightChargeQty += typCommodityDetail.ChargedWeight 'add to the weight for this line
                        decTotalCubic += typLine.Metrics.Cubic
                        _bAnyWeightBasedItems = True

                        If (From x In typLineChargeDetail._CommodityDetail Where x.Key = iLine AndAlso x.Value.ChargeableCommodityID > 0L).ToList.Count <= 0 Then typMainPricingCode.AssignValuesToPricingCode(typConsignment, CLng(iLine))
                    Next
                ' Covers the remaining overall methods, such as STANDARD and WEIGHT_BY_ITEM, with
                ' a per-line choice like the item-count branch. It also marks the lines as
                ' containing cube for the search.
                Case Else   'any other option will mean weight is calculated the same as item by item basis

                    For Each iLine As Integer In typMainItemLines.Keys
                        Dim typLine As cls_TMS_ConsignmentLine = typMainItemLines.Item(iLine)
                        Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(iLine)
                        typCommodityDetail.CubicConversionUnit = GetCubicConversionUnit(typConsignment, iLine, typMainPricingCode)
                        If typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic > typLine.Metrics.Weight Then
                            typCommodityDetail.ChargedWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight

                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        Else
                            typCommodityDetail.ChargedWeight = typLine.Metrics.Weight
                            If _bUseTonnesForWeightCalculation Then
                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                            Else
                                rChargeWeight = typCommodityDetail.ChargedWeight
                            End If
                            clsTransportPricingCommon.DescribeCubicConversion(False, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                        End If
                        If typLine.Metrics.Weight <= 0 And typLine.Metrics.Cubic <= 0 Then
                            typLine.CalcDescription.AppendLine($"Metric details missing.")
                        End If
                        If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                            typLine.CubicWeight = CDec(typCommodityDetail.CubicConversionUnit * typLine.Metrics.Cubic)
                        Else
                            typLine.CubicWeight = typCommodityDetail.ChargedWeight

                        End If
                        typConsignment.CubicWeight += typLine.CubicWeight
                        decWeightChargeQty += typCommodityDetail.ChargedWeight ' add to the weight for this line
                        decTotalCubic += typLine.Metrics.Cubic
                        _bAnyWeightBasedItems = True
                        typMainPricingCode.AssignValuesToPricingCode(typConsignment, CLng(iLine))                     'assign values to the pricing code object per line
                        ' The calculation method table ID comes from the PRICING_CALC_METHOD
                        ' parameter and is set on the main code again for each line.
                        typMainPricingCode.SetPricingTableID(enumPricingTableType.CalculationMethod, clsParamVar.GetID(_typConnection, "PRICING_CALC_METHOD", 1, ReturnTypes.NumField1, False))
                        bLineContainsCube = True

                    Next
            End Select
            ' The kilogram charged weights are summed first and then converted; for example, 850
            ' plus 650 gives 1500, which becomes 1.5. From here on decWeightChargeQty is the
            ' figure the rate search and the ratios use.
            If _bUseTonnesForWeightCalculation Then
                decWeightChargeQty = decWeightChargeQty / 1000                                        'convert to MT before the search
            End If
            bHasItemBasedBreaks = False
            ' BY_WEIGHT is only a starting value; each successful search replaces it with the
            ' calculation method the main code reports.
            eCalcMethod = ePricingCalculationMethod.BY_WEIGHT
            ' This search object only lives until the pricing-code loop, which creates a new one
            ' for each code.
            typWeightSrch = New cls_PricingSearch
            sCumulativePriceString = String.Empty
            decCumulativeWeight = 0
            decCumulativeItems = 0
            With typConsignment
                'set the pricing date to use as the consignment date
                typWeightSrch.SearchDate = clsTransportPricingCommon.GetConsignmentPricingDate(typConsignment, _typConnection)
                typWeightSrch.SearchQuantity = 0
                ' The AndAlso chain makes GetPricingTableID run, and fill lPricingItemID, only
                ' when the itemisation table exists. When auto pricing is on and no item is set,
                ' the weight unit's pricing item is filled in.
                If _typCalc.AutoPricingChargeItem AndAlso typMainPricingCode.Contains(enumPricingTableType.ERTItemizationBP_32) AndAlso typMainPricingCode.GetPricingTableID(enumPricingTableType.ERTItemizationBP_32, lPricingItemID) AndAlso lPricingItemID <= 0 Then
                    typMainPricingCode.SetPricingTableID(enumPricingTableType.ERTItemizationBP_32, clsTransportPricingCommon.GetPricingItemFromUOMType(eUOMType.Weight, _typConnection))
                End If
                ' The main code is always first in the list; any associated weight codes follow in
                ' the order of _glAssocPrcCodes.
                For Each typPricingCode As clsNewPricingCodeVariables In lstPricingCodes
                    'lines without a chargeable commodity for an associated pricing code are priced for that code

                    If typPricingCode IsNot typMainPricingCode Then
                        ' Associated codes take their values at consignment level (index 0)
                        ' instead of per line, and get the calculation method from the same
                        ' parameter as the main code.
                        typPricingCode.AssignValuesToPricingCode(typConsignment, 0)
                        typPricingCode.SetPricingTableID(enumPricingTableType.CalculationMethod, clsParamVar.GetID(_typConnection, "PRICING_CALC_METHOD", 1, ReturnTypes.NumField1, False))
                        loadChargeLines = New Dictionary(Of Integer, cls_TMS_ConsignmentLine)
                        For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                            result = typConsignment.ConsignmentLines(iLine).CalcDescription
                            ' Using this code's extra charge details, a line is included when the
                            ' code has no details at all, the line has no entry, or the entry has
                            ' neither a commodity ID nor pallet charging.
                            If Not typLineChargeDetail._ExtraChargeDetails.ContainsKey(typPricingCode.prmPricingCode.ID) OrElse Not typLineChargeDetail._ExtraChargeDetails.Item(typPricingCode.prmPricingCode.ID).ContainsKey(iLine) OrElse (typLineChargeDetail._ExtraChargeDetails.Item(typPricingCode.prmPricingCode.ID).Item(iLine).ChargeableCommodityID <= 0L AndAlso Not typLineChargeDetail._ExtraChargeDetails.Item(typPricingCode.prmPricingCode.ID).Item(iLine).ChargedAsPallet) Then
                                loadChargeLines.Add(iLine, typConsignment.ConsignmentLines(iLine))
                            End If
                        Next
                    Else
                        ' The main code prices exactly the lines chosen in the first pass.
                        loadChargeLines = typMainItemLines
                        result = typWeightSrch.PricingResultDescription
                    End If
                    typWeightSrch = New cls_PricingSearch    'create a new search as we need to record messages in the right places
                    typPricingCode.AssignToPricingSearch(typWeightSrch, enumPricingTableType.None)
                    'make sure it contains pricing using the search date of the consignment note
                    typWeightSrch.SearchDate = clsTransportPricingCommon.GetConsignmentPricingDate(typConsignment, _typConnection)
                    typWeightSrch.SearchQuantity = CDbl(decWeightChargeQty)     'the consignment's charged weight picks its break
                    ' The search quantity is the whole consignment's charged weight, so every line
                    ' is rated from the same break. bLineContainsCube is passed through to the
                    ' search.
                    eTrueFalseError = typPricingCode.SearchPricingValues(typWeightSrch, True, True, bLineContainsCube)         'query for dimension pricing values but continue regardless of if any charges are found
                    'Check if there is a successful result
                    If eTrueFalseError = TrueFalseErrorType.True Then
                        'check if the weight rule is to use cumulative breaks
                        bHasItemBasedBreaks = (typMainPricingCode.GetFeedBackEnum(enumPricingTableType.WeightBandRuleBP_16) = 2)
                        eCalcMethod = CType(typMainPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod), ePricingCalculationMethod)
                        ' SIMPLE_CHARGE is not named in the line-level Select, so a method of NONE
                        ' is priced by the weight branch.
                        If eCalcMethod = ePricingCalculationMethod.NONE Then eCalcMethod = ePricingCalculationMethod.SIMPLE_CHARGE
                        'for each commodity line get the rate
                        For Each iLine As Integer In loadChargeLines.Keys
                            Dim typLine As cls_TMS_ConsignmentLine = loadChargeLines.Item(iLine)
                            Dim decLineCharge As Decimal = 0
                            Dim decChargeAreaSummary As Decimal = 0
                            Dim decOverheadCharge As Decimal = 0
                            ' Associated codes can include lines that carry a chargeable commodity
                            ' ID in _CommodityDetail, because their line list comes from extra
                            ' charge details; this check skips such lines for every code.
                            If (From x In typLineChargeDetail._CommodityDetail Where x.Key = iLine AndAlso x.Value.ChargeableCommodityID > 0L).ToList.Count <= 0 Then
                                Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail = typLineChargeDetail._CommodityDetail.Item(iLine)

                                If typPricingCode Is typMainPricingCode Then
                                    'this is the same as the main pricing code then use the real object
                                    'clear the descriptions as the actual weight used will be described again
                                    typLine.CalcDescription.Clear()
                                    typLine.CommodityDetailDesc.Clear()
                                    result = typLine.CalcDescription
                                Else
                                    ' For an associated code, the explanation goes into the
                                    ' search's description, which is later appended to the extra
                                    ' charge line's price message.
                                    result = typWeightSrch.PricingResultDescription
                                End If
                                ' A line with items but no weight and no cubic gets no price,
                                ' total or surcharge from any code. Only the main code marks it as
                                ' not priced and describes why.
                                If typLine.Metrics.Items > 0 And typLine.Metrics.Weight <= 0 And typLine.Metrics.Cubic <= 0 Then
                                    If (typPricingCode Is typMainPricingCode) Then
                                        typLine.CommodityDetailDesc.AppendLine($"Weight 0 Kgs")
                                        typLine.CommodityDetailDesc.AppendLine($"Volume 0 m3")
                                        result.AppendLine($"Weight and Volume details missing.")
                                        typLine.PricedOK = YesNoType.No
                                    End If
                                Else
                                    Select Case eCalcMethod
                                        ' The line is charged on its own cubic, but the rate is
                                        ' looked up on the total cubic of all priced lines.
                                        Case ePricingCalculationMethod.SIMPLE_CUBIC   'cubic based calculation
                                            If typPricingCode Is typMainPricingCode Then
                                                'this is the same as the main pricing code then use the real object
                                                typLine.CommodityDetailDesc.AppendLine($"Volume {FormQty(typLine.Metrics.Cubic)} m3")
                                                decMinPricedItemsWeight = 0
                                                decMinPricedItems = typLine.Metrics.Cubic
                                            End If
                                            typWeightSrch.SearchQuantity = CDbl(decTotalCubic)  'use the total cubic of all lines for the search
                                            ' Re-runs the search with the total cubic in place of
                                            ' the charged weight the code was first searched with.
                                            eTrueFalseError = typWeightSrch.SearchChangedQty       'change the search to a quantity search
                                            If typPricingCode Is typMainPricingCode Then
                                                'keep the latest pricing search object for weight charge calculation
                                                typMainPricingCode.LastPricingSearch = CType(typWeightSrch.Clone, cls_PricingSearch)
                                            End If
                                            If eTrueFalseError = TrueFalseErrorType.True Then
                                                'check if max qty is exceeded and cap the charged volume against it if needed
                                                If typWeightSrch.ExceededMaxQtyCapping Then
                                                    ' For example, with MaximumQty 10, 7 m3 already
                                                    ' charged and a 5 m3 line, only 3 m3 is charged on
                                                    ' this line.
                                                    If CDbl(decCumulativeItems + decMinPricedItems) > typWeightSrch.MaximumQty Then
                                                        'reduce the volume so that it reaches the charge limit
                                                        decMinPricedItems = CDec(typWeightSrch.MaximumQty - decCumulativeItems)
                                                    End If
                                                End If
                                                ' Only the main code without an overridden subtotal
                                                ' works out a line charge here. In every other case
                                                ' only the fixed share is set and decLineCharge
                                                ' stays zero.
                                                If (typPricingCode Is typMainPricingCode) AndAlso .OverrideSubTotal = YesNoType.No AndAlso ._ChargeOverrideSubtotal = YesNoType.No Then
                                                    'the fixed value portion is distributed over the lines in the ratio of cubic used
                                                    If decTotalCubic > 0 And typWeightSrch.FixedValue > 0 Then
                                                        ' For example, a fixed value of 30 on a 2 m3 line
                                                        ' out of 5 m3 in total gives a share of 12.
                                                        decChargeAreaSummary = CDec(typWeightSrch.FixedValue * (typLine.Metrics.Cubic / decTotalCubic))
                                                    End If
                                                    Dim decMinDiff As Decimal = 0
                                                    ' With a whole-document minimum, only the highest
                                                    ' minimum seen and the line it came from are
                                                    ' recorded on _typCalc for use after this method;
                                                    ' nothing is added to the line here.
                                                    If _typCalc.bApplyMinToWhole Then
                                                        If _typCalc.decDocumentMinimum < typWeightSrch.MinimumValue Then
                                                            _typCalc.iMinAtLine = iLine  'record the line on which the min was found
                                                            _typCalc.decDocumentMinimum = CDec(typWeightSrch.MinimumValue)
                                                            _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                        End If
                                                    Else
                                                        'work out the total minimum amount still to be charged and divide it up in the same way
                                                        If decTotalCubic * typWeightSrch.VariableValue + typWeightSrch.FixedValue < typWeightSrch.MinimumValue Then
                                                            decMinDiff = CDec(typWeightSrch.MinimumValue - (decTotalCubic * typWeightSrch.VariableValue + typWeightSrch.FixedValue))
                                                        End If
                                                        If decTotalCubic > 0 Then decOverheadCharge = CDec(decMinDiff * (typLine.Metrics.Cubic / decTotalCubic))
                                                    End If
                                                    If bHasItemBasedBreaks Then
                                                        'if any break is a cumulative break then a cumulative calculation will have to take place
                                                        decLineCharge += GetCumulativePrice(typWeightSrch.QtyBreaks, decCumulativeItems, decMinPricedItems, sCumulativePriceString)
                                                    Else
                                                        ' For example, 2 m3 at 10, plus a fixed share of 12
                                                        ' and a minimum share of 8, gives 40 before
                                                        ' RoundNumber.
                                                        decLineCharge += gcmlFunction.RoundNumber((decMinPricedItems * typWeightSrch.VariableValue) + decChargeAreaSummary + decOverheadCharge, -1)
                                                    End If
                                                    ' Carries the charged cubic forward so the next
                                                    ' line's capping and cumulative break start after
                                                    ' this one.
                                                    decCumulativeItems += decMinPricedItems
                                                Else
                                                    If decTotalCubic > 0 And typWeightSrch.FixedValue > 0 Then
                                                        decChargeAreaSummary = CDec(typWeightSrch.FixedValue * (typLine.Metrics.Cubic / decTotalCubic))
                                                    End If
                                                End If
                                            Else
                                                If typPricingCode Is typMainPricingCode Then
                                                    ' A failed main-code search marks the lines as
                                                    ' failed, and Exit For leaves this line loop; the
                                                    ' next pricing code is still processed. A failed
                                                    ' associated search records nothing here and falls
                                                    ' through to the explanation and posting below.
                                                    SetConsignmentLinesFailedWeightPricing(typConsignment, typWeightSrch, typLineChargeDetail, sErrorMessage, loadChargeLines, typMainPricingCode)
                                                    Exit For
                                                End If
                                            End If
                                        ' The rate is chosen by the line's own charged weight, but
                                        ' the charge is per item. For example, 120 kg falls in a
                                        ' break of 5 per unit, and 4 items give 20 before shares.
                                        Case ePricingCalculationMethod.BY_WEIGHT_BREAK
                                            Dim decWeightQty As Decimal = 0
                                            If typPricingCode Is typMainPricingCode Then
                                                'this is the same as the main pricing code then use the real object
                                                typLine.CommodityDetailDesc.AppendLine($"Weight {FormQty(typLine.Metrics.Weight)} {_sCubicUOM}s")
                                                decCubicConversionRate = GetCubicConversionUnit(typConsignment, iLine, typMainPricingCode)
                                                'take out the cubic weight this line added in the totals, it is added again below
                                                typConsignment.CubicWeight -= typLine.CubicWeight
                                                ' With no cubic, the actual weight is used. When
                                                ' ALWAYS_POPULATE_CUBIC_WEIGHT is Yes, the line's
                                                ' CubicWeight becomes zero and nothing is added back
                                                ' to the consignment total.
                                                If typLine.Metrics.Cubic = 0 Then
                                                    'no cubic so the weight is used as it is
                                                    decWeightQty = CDec(typLine.Metrics.Weight)
                                                    If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                        typLine.CubicWeight = 0
                                                    Else
                                                        typLine.CubicWeight = decWeightQty
                                                        typConsignment.CubicWeight += decWeightQty
                                                    End If
                                                    If _bUseTonnesForWeightCalculation Then decWeightQty = decWeightQty / 1000
                                                ElseIf typLine.Metrics.Cubic * decCubicConversionRate > typLine.Metrics.Weight Then
                                                    decWeightQty = CDec(typLine.Metrics.Cubic * decCubicConversionRate)
                                                    typLine.CubicWeight = decWeightQty
                                                    typConsignment.CubicWeight += decWeightQty
                                                    If _bUseTonnesForWeightCalculation Then decWeightQty = decWeightQty / 1000
                                                    clsTransportPricingCommon.DescribeCubicConversion(True, typLine, decCubicConversionRate, typLine.Metrics.Cubic, decWeightQty, _sCubicUOM, _typConnection)
                                                Else
                                                    'if cubic weight is less than weight then use the weight
                                                    decWeightQty = CDec(typLine.Metrics.Weight)

                                                    ' The actual weight wins here, but when
                                                    ' ALWAYS_POPULATE_CUBIC_WEIGHT is Yes the converted
                                                    ' volume is still recorded as the line's cubic
                                                    ' weight.
                                                    If _typPricingDefaultVar.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then
                                                        typLine.CubicWeight = CDec(typLine.Metrics.Cubic * decCubicConversionRate)
                                                        typConsignment.CubicWeight += typLine.CubicWeight
                                                    Else
                                                        typLine.CubicWeight = decWeightQty
                                                        typConsignment.CubicWeight += decWeightQty
                                                    End If

                                                    If _bUseTonnesForWeightCalculation Then decWeightQty = decWeightQty / 1000
                                                    clsTransportPricingCommon.DescribeCubicConversion(False, typLine, decCubicConversionRate, typLine.Metrics.Cubic, decWeightQty, _sCubicUOM, _typConnection)
                                                End If
                                            Else
                                                'not the main code so only the weight to use per item is needed
                                                If typLine.Metrics.Cubic = 0 Or (typLine.Metrics.Cubic * decCubicConversionRate) <= typLine.Metrics.Weight Then
                                                    ' Associated codes use the actual weight when there
                                                    ' is no cubic or the converted volume does not
                                                    ' exceed it. The conversion rate is the one the main
                                                    ' code's pass last set.
                                                    decWeightQty = CDec(typLine.Metrics.Weight)
                                                Else
                                                    decWeightQty = CDec(typLine.Metrics.Cubic * decCubicConversionRate)
                                                End If
                                                If _bUseTonnesForWeightCalculation Then
                                                    decWeightQty = decWeightQty / 1000
                                                End If
                                            End If

                                            If typPricingCode Is typMainPricingCode Then
                                                ' A line with neither weight nor a converted
                                                ' quantity is marked as not priced, although its
                                                ' search below still runs.
                                                If typLine.Metrics.Weight = 0 And decWeightQty = 0 Then
                                                    typLine.PricedOK = YesNoType.No
                                                End If
                                                typLine.CommodityDetailDesc.AppendLine($"{FormQty(typLine.Metrics.Items)} items")
                                                decMinPricedItemsWeight = 0
                                                decMinPricedItems = typLine.Metrics.Cubic
                                            End If

                                            ' Each line is searched on its own weight quantity, so
                                            ' different lines can land in different breaks.
                                            typWeightSrch.SearchQuantity = CDbl(decWeightQty)       'change the search quantity to the weight unit
                                            eTrueFalseError = typWeightSrch.SearchChangedQty
                                            ' Both the main code and associated codes keep a copy
                                            ' of this line's search.
                                            typPricingCode.LastPricingSearch = CType(typWeightSrch.Clone, cls_PricingSearch)
                                            ' From here on decWeightQty holds the item count,
                                            ' which is the quantity the rate is multiplied by.
                                            decWeightQty = typLine.Metrics.Items

                                            ' Associated codes stop after the search; the posting
                                            ' step below builds their surcharge from the search's
                                            ' own values.
                                            If typPricingCode IsNot typMainPricingCode Then Exit Select 'only the main pricing code calculates the rates

                                            If eTrueFalseError = TrueFalseErrorType.True Then
                                                typWeightSrch.ExceededMaxQtyCapping()
                                                If (.OverrideSubTotal = YesNoType.No) And (._ChargeOverrideSubtotal = YesNoType.No) Then
                                                    Dim decDiffMin As Decimal = 0
                                                    ' Same as in the cubic branch: with a whole-document
                                                    ' minimum, only the highest minimum and its line are
                                                    ' recorded.
                                                    If _typCalc.bApplyMinToWhole Then
                                                        If _typCalc.decDocumentMinimum < typWeightSrch.MinimumValue Then
                                                            _typCalc.iMinAtLine = iLine
                                                            _typCalc.decDocumentMinimum = CDec(typWeightSrch.MinimumValue)
                                                            _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                        End If
                                                    Else
                                                        ' The shortfall test uses the total cubic with the
                                                        ' found rates. decDiffMin is only set when that
                                                        ' falls under the minimum, and it is spread into
                                                        ' decOverheadCharge when the total cubic and the
                                                        ' item count are both above zero.
                                                        If decTotalCubic * typWeightSrch.VariableValue + typWeightSrch.FixedValue < typWeightSrch.MinimumValue Then
                                                            decDiffMin = CDec((decWeightQty * typWeightSrch.VariableValue + typWeightSrch.FixedValue) - typWeightSrch.MinimumValue)
                                                        End If
                                                        If decTotalCubic > 0 And decWeightQty > 0 Then
                                                            decOverheadCharge = CDec(decDiffMin * (typLine.Metrics.Items / decWeightQty))
                                                        End If
                                                    End If
                                                    If bHasItemBasedBreaks Then
                                                        ' The cumulative price starts from a zero base, so
                                                        ' each line is banded on its own instead of
                                                        ' following earlier lines.
                                                        decLineCharge += GetCumulativePrice(typWeightSrch.QtyBreaks, 0, decMinPricedItems, sCumulativePriceString)
                                                    Else
                                                        ' For example, 4 items at 5 per unit with no shares
                                                        ' gives 20 before RoundNumber.
                                                        decLineCharge += gcmlFunction.RoundNumber((decWeightQty * typWeightSrch.VariableValue) + decChargeAreaSummary + decOverheadCharge, -1)
                                                    End If
                                                End If

                                            Else
                                                ' Handled the same way as a failed cubic search: the
                                                ' lines are marked as failed and this line loop
                                                ' ends.
                                                SetConsignmentLinesFailedWeightPricing(typConsignment, typWeightSrch, typLineChargeDetail, sErrorMessage, loadChargeLines, typMainPricingCode)
                                                Exit For
                                            End If
                                        Case Else   'this defaults to weight based calculation
                                            Select Case _eOverallMethod
                                                Case enumConOverallPricingMethod.CUBIC_RULES_BY_ITEM, enumConOverallPricingMethod.WEIGHT_OVERALL
                                                    ' Methods that rate the consignment as a whole
                                                    ' search on the total charged weight; WEIGHT_BY_ITEM
                                                    ' searches on this line's charged weight alone. Any
                                                    ' method not listed keeps the quantity already on
                                                    ' the search.
                                                    typWeightSrch.SearchQuantity = CDbl(decWeightChargeQty)
                                                Case enumConOverallPricingMethod.WEIGHT_BY_ITEM
                                                    typWeightSrch.SearchQuantity = CDbl(typCommodityDetail.ChargedWeight)
                                                    If _bUseTonnesForWeightCalculation Then
                                                        typWeightSrch.SearchQuantity = typWeightSrch.SearchQuantity / 1000
                                                    End If
                                                Case enumConOverallPricingMethod.STANDARD, enumConOverallPricingMethod.CUBIC_OVERALL_TOTALS_CW1, enumConOverallPricingMethod.CUBIC_OVERALL_TOTALS_CW2, enumConOverallPricingMethod.ITEMCOUNT_BASE_NO_CUBIC
                                                    typWeightSrch.SearchQuantity = CDbl(decWeightChargeQty)
                                            End Select
                                            eTrueFalseError = typWeightSrch.SearchChangedQty
                                            typPricingCode.LastPricingSearch = CType(typWeightSrch.Clone, cls_PricingSearch)
                                            ' bUseOverallWeight can only be set under
                                            ' CUBIC_RULES_BY_ITEM. The Contains check keeps the
                                            ' message to one copy even though every line and every
                                            ' code passes through here.
                                            If bUseOverallWeight Then
                                                Dim sCubicMessage As String = ""
                                                sCubicMessage = String.Format("Using cubic conversion of {0} {1}/m3 x {2} m3, new total weight used = {3} {4}", FormQty(GetCubicConversionUnit(typConsignment, 0, typMainPricingCode)), _sCubicUOM, FormQty(typConsignment.GetTotalCubic(-1)), FormQty(decWeightChargeQty), _sCubicUOM)
                                                If Not typConsignment.ConsignmentCalcDescription.ToString.Contains(sCubicMessage) Then
                                                    typConsignment.ConsignmentCalcDescription.AppendLine(sCubicMessage)
                                                End If
                                            End If
                                            If eTrueFalseError = TrueFalseErrorType.True Then
                                                If _bUseTonnesForWeightCalculation Then
                                                    ' This figure is the line's actual weight, used only
                                                    ' for the "Weight" line of the commodity
                                                    ' description.
                                                    rChargeWeight = CDec(typLine.Metrics.Weight / 1000)
                                                Else
                                                    rChargeWeight = CDec(typLine.Metrics.Weight)
                                                End If
                                                If typPricingCode Is typMainPricingCode Then
                                                    typLine.CommodityDetailDesc.AppendLine($"Weight {FormQty(rChargeWeight)} {_sCubicUOM}")
                                                    ' The main code cleared the line's description
                                                    ' earlier, so the cubic conversion wording is
                                                    ' written again here, using the same choice the
                                                    ' first pass made for this overall method.
                                                    Select Case _eOverallMethod
                                                        Case enumConOverallPricingMethod.CUBIC_RULES_BY_ITEM, enumConOverallPricingMethod.ITEMCOUNT_BASE_NO_CUBIC
                                                            If bUseOverallWeight Then
                                                                If _bUseTonnesForWeightCalculation Then
                                                                    rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                                Else
                                                                    rChargeWeight = typCommodityDetail.ChargedWeight
                                                                End If
                                                                clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                                                            End If
                                                        Case enumConOverallPricingMethod.WEIGHT_OVERALL
                                                            Dim decLinesWeight As Decimal = CDec(loadChargeLines.Values.Where(Function(f1) f1.ConsignmentID = typLine.ConsignmentID).Sum(Function(f1) f1.Weight))
                                                            If CDec(loadChargeLines.Values.Where(Function(f1) f1.ConsignmentID = typLine.ConsignmentID).Sum(Function(f1) f1.Cubic)) * typCommodityDetail.CubicConversionUnit > decLinesWeight Then
                                                                If _bUseTonnesForWeightCalculation Then
                                                                    rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                                Else
                                                                    rChargeWeight = typCommodityDetail.ChargedWeight
                                                                End If
                                                                clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                                                            End If
                                                        Case Else
                                                            If typLine.Metrics.Cubic * typCommodityDetail.CubicConversionUnit > typLine.Metrics.Weight Then
                                                                If _bUseTonnesForWeightCalculation Then
                                                                    rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                                Else
                                                                    rChargeWeight = typCommodityDetail.ChargedWeight
                                                                End If
                                                                clsTransportPricingCommon.DescribeCubicConversion(True, typLine, typCommodityDetail.CubicConversionUnit, typLine.Metrics.Cubic, rChargeWeight, _sCubicUOM, _typConnection)
                                                            End If
                                                    End Select
                                                End If
                                                ' The line's charged weight, converted into tonnes
                                                ' when configured, is the quantity charged here, so
                                                ' it matches the units of decWeightChargeQty.
                                                decMinPricedItemsWeight = typCommodityDetail.ChargedWeight
                                                If _bUseTonnesForWeightCalculation Then
                                                    decMinPricedItemsWeight = decMinPricedItemsWeight / 1000
                                                End If
                                                decMinPricedItems = 0
                                                ' For example, with MaximumQty 2000, 1800 already
                                                ' charged and a 300 line, only 200 is charged on
                                                ' this line.
                                                If typWeightSrch.ExceededMaxQtyCapping AndAlso CDbl(decCumulativeWeight + decMinPricedItemsWeight) > typWeightSrch.MaximumQty Then
                                                    decMinPricedItemsWeight = CDec(typWeightSrch.MaximumQty - decCumulativeWeight)
                                                End If
                                                ' In Visual Basic, And binds tighter than Or, so
                                                ' associated codes always enter here, while the main
                                                ' code enters only when neither subtotal override is
                                                ' set.
                                                If .OverrideSubTotal = YesNoType.No And ._ChargeOverrideSubtotal = YesNoType.No Or Not (typPricingCode Is typMainPricingCode) Then
                                                    'the fixed value portion is distributed over the lines in the ratio of weight used
                                                    If decWeightChargeQty > 0 And typWeightSrch.FixedValue > 0 Then
                                                        ' For example, a fixed value of 40 on a line charged
                                                        ' at 300 out of 1200 gives a share of 10.
                                                        decChargeAreaSummary = CDec(typWeightSrch.FixedValue * (typCommodityDetail.ChargedWeight / decWeightChargeQty))
                                                    End If
                                                    Dim decMinDifference As Decimal = 0
                                                    If _typCalc.bApplyMinToWhole Then
                                                        If _typCalc.decDocumentMinimum < typWeightSrch.MinimumValue Then
                                                            _typCalc.iMinAtLine = iLine
                                                            _typCalc.decDocumentMinimum = CDec(typWeightSrch.MinimumValue)
                                                            _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                        End If
                                                    Else
                                                        If decWeightChargeQty * typWeightSrch.VariableValue + typWeightSrch.FixedValue < typWeightSrch.MinimumValue Then
                                                            ' For example, 1200 at 0.05 plus 40 gives 100, which
                                                            ' is under a minimum of 150, so 50 is owed. The next
                                                            ' step gives a line charged at 300 out of 1200 a
                                                            ' quarter of that, which is 12.5.
                                                            decMinDifference = CDec(typWeightSrch.MinimumValue - (decWeightChargeQty * typWeightSrch.VariableValue + typWeightSrch.FixedValue))
                                                        End If
                                                        If decWeightChargeQty > 0 Then
                                                            decOverheadCharge = decMinDifference * (typCommodityDetail.ChargedWeight / decWeightChargeQty)
                                                        End If
                                                    End If
                                                    If bHasItemBasedBreaks Then    'if any break is a cumulative break then a cumulative calculation will have to take place
                                                        decLineCharge += GetCumulativePrice(typWeightSrch.QtyBreaks, decCumulativeWeight, decMinPricedItemsWeight, sCumulativePriceString)
                                                    Else
                                                        ' For example, 300 at 0.05, plus shares of 10 and
                                                        ' 12.5, gives 37.5 before RoundNumber.
                                                        decLineCharge += gcmlFunction.RoundNumber((decMinPricedItemsWeight * typWeightSrch.VariableValue) + decChargeAreaSummary + decOverheadCharge, -1)
                                                    End If
                                                    ' Carries the charged weight forward so later lines
                                                    ' see it when capping and when using cumulative
                                                    ' breaks.
                                                    decCumulativeWeight += decMinPricedItemsWeight
                                                End If
                                            Else
                                                SetConsignmentLinesFailedWeightPricing(typConsignment, typWeightSrch, typLineChargeDetail, sErrorMessage, loadChargeLines, typMainPricingCode)
                                                ' Unlike the other methods, this returns from the
                                                ' whole method, so later lines, later codes and the
                                                ' consignment's PricedOK at the end are all skipped.
                                                Exit Sub
                                            End If
                                    End Select

                                    'do we have a price for this weight line ?
                                    If typWeightSrch.PricingCodeID = typMainPricingCode.prmPricingCode.ID Then
                                        'set the consignment lines to passed for weight pricing
                                        typLine.PricedOK = YesNoType.Yes
                                        typLineChargeDetail.ChargeRate = CDec(typWeightSrch.VariableValue)  'use the last value rather than an accumulative value
                                        typLineChargeDetail.ChargeFixedAmt = CDec(typWeightSrch.FixedValue)
                                        If .OverrideSubTotal = YesNoType.No AndAlso ._ChargeOverrideSubtotal = YesNoType.No Then
                                            ' Without a whole-document minimum, a line below the
                                            ' minimum is raised to it; for example, 40 under a
                                            ' minimum of 60 becomes 60. With a whole-document
                                            ' minimum, only the highest minimum is recorded.
                                            If decLineCharge < typWeightSrch.MinimumValue And Not _typCalc.bApplyMinToWhole Then
                                                decLineCharge = CDec(typWeightSrch.MinimumValue)
                                                typLineChargeDetail.MinChargeAmt = CDec(typWeightSrch.MinimumValue)
                                            ElseIf decLineCharge < typWeightSrch.MinimumValue And _typCalc.bApplyMinToWhole Then
                                                If (_typCalc.decDocumentMinimum < typWeightSrch.MinimumValue) Then
                                                    _typCalc.iMinAtLine = iLine
                                                    _typCalc.decDocumentMinimum = CDec(typWeightSrch.MinimumValue)
                                                    _typCalc.eMinAppliesTo = cls_TMSPricingCalculationVariables.enumMinAppliesTo.Weight
                                                End If
                                            End If
                                        End If


                                    End If
                                    Dim sExplain As String = typWeightSrch.ExplainSearchSuccess
                                    ' For the main code this goes into the line's description; for
                                    ' an associated code it goes into the search's description.
                                    If sExplain <> "" Then result.AppendLine(sExplain)
                                    Dim sPriceDetail As String = String.Empty
                                    Select Case eCalcMethod
                                        Case ePricingCalculationMethod.SIMPLE_CUBIC   'cubic based calculation
                                            If bHasItemBasedBreaks Then
                                                sPriceDetail = String.Format("Cumulative Cubic volume calculation using (m3) {0}", sCumulativePriceString)
                                            Else
                                                sPriceDetail = String.Format("Cubic volume calculation using {0} m3", FormQty(typLine.Metrics.Cubic))
                                            End If
                                            ' Notes when the rate came from the total cubic rather
                                            ' than the line's own volume. The note is left out
                                            ' when cumulative breaks are used.
                                            If typLine.Metrics.Cubic <> decTotalCubic And bHasItemBasedBreaks = False Then
                                                sPriceDetail += String.Format(", Price attained using {0} m3", FormQty(decTotalCubic))
                                            End If

                                            ' Notes when capping charged less than the line's full
                                            ' volume.
                                            If CDbl(decMinPricedItems) <> typLine.Metrics.Cubic Then
                                                sPriceDetail += String.Format(", Only charged for {0} m3", FormQty(decMinPricedItems))
                                            End If
                                            result.AppendLine(sPriceDetail)

                                        Case ePricingCalculationMethod.BY_WEIGHT_BREAK
                                            If bHasItemBasedBreaks Then
                                                'add the cumulative string message for each weight break
                                                sPriceDetail = String.Format("Item by Weight break based cumulative calculation using ({0}) {1}", _sCubicUOM, sCumulativePriceString)
                                            Else
                                                ' The display figure is the line's charged weight
                                                ' from the first pass, converted into tonnes when
                                                ' configured.
                                                If _bUseTonnesForWeightCalculation Then
                                                    rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                Else

                                                    rChargeWeight = typCommodityDetail.ChargedWeight
                                                End If
                                                sPriceDetail = String.Format("Item by Weight break based calculation using {0} {1}", FormQty(rChargeWeight), _sCubicUOM)
                                            End If
                                            result.AppendLine(sPriceDetail)

                                        Case Else
                                            'add the cumulative string message for each weight break
                                            If bHasItemBasedBreaks Then
                                                sPriceDetail = String.Format("Weight based cumulative calculation using ({0}) {1}", _sCubicUOM, sCumulativePriceString)
                                            Else
                                                If _bUseTonnesForWeightCalculation Then
                                                    rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                Else
                                                    rChargeWeight = typCommodityDetail.ChargedWeight
                                                End If
                                                sPriceDetail = String.Format("Weight based calculation using {0} {1}", FormQty(rChargeWeight), _sCubicUOM)
                                            End If
                                            If _bUseTonnesForWeightCalculation Then
                                                rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                            Else
                                                rChargeWeight = typCommodityDetail.ChargedWeight
                                            End If
                                            Select Case _eOverallMethod
                                                ' Only methods that search on the consignment total
                                                ' note the total used, and only when it differs from
                                                ' this line's figure.
                                                Case enumConOverallPricingMethod.CUBIC_OVERALL_TOTALS_CW1, enumConOverallPricingMethod.CUBIC_RULES_BY_ITEM, enumConOverallPricingMethod.WEIGHT_OVERALL, enumConOverallPricingMethod.CUBIC_OVERALL_TOTALS_CW2, enumConOverallPricingMethod.ITEMCOUNT_BASE_NO_CUBIC
                                                    If rChargeWeight <> decWeightChargeQty And bHasItemBasedBreaks = False Then sPriceDetail += String.Format(", Pricing rate found using overall total of {0} {1}", FormQty(decWeightChargeQty), _sCubicUOM)
                                            End Select
                                            ' Notes when capping or tonne conversion leaves a
                                            ' charged weight that differs from the displayed
                                            ' charged weight.
                                            If decMinPricedItemsWeight <> rChargeWeight Then
                                                sPriceDetail += String.Format(", Only charged for {0} {1}", FormQty(decMinPricedItemsWeight), _sCubicUOM)
                                            End If
                                            result.AppendLine(sPriceDetail)
                                    End Select

                                    SetConsignmentReciprocalMessages(typWeightSrch, typLine, typMainPricingCode, False)  'outputs any message for this pricing search as a reciprocal to the main code
                                    ' With cumulative breaks the rate line is already in
                                    ' sCumulativePriceString, so only the fixed and minimum parts
                                    ' are described. The ratio text is added only when more than
                                    ' one line is priced here.
                                    If bHasItemBasedBreaks Then
                                        sPriceDetail = ""
                                        If eCalcMethod = ePricingCalculationMethod.SIMPLE_CUBIC Then
                                            If typWeightSrch.FixedValue > 0 Then
                                                sPriceDetail += String.Format("Fixed value {0}, ", FormCurrency(CDec(typWeightSrch.FixedValue)))
                                                If iPricedLines > 1 Then sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}, ", typLine.Metrics.Cubic, decTotalCubic, FormCurrency(decChargeAreaSummary))
                                            End If
                                            If decOverheadCharge > 0 Then
                                                sPriceDetail += String.Format("Minimum fee {0}", FormCurrency(CDec(typWeightSrch.MinimumValue)))
                                                If iPricedLines > 1 Then sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}", typLine.Metrics.Cubic, decTotalCubic, FormCurrency(decOverheadCharge))
                                            End If
                                        Else
                                            If typWeightSrch.FixedValue > 0 Then
                                                sPriceDetail += String.Format("Fixed value {0}, ", FormCurrency(CDec(typWeightSrch.FixedValue)))
                                                If iPricedLines > 1 Then
                                                    If _bUseTonnesForWeightCalculation Then
                                                        rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                    Else
                                                        rChargeWeight = typCommodityDetail.ChargedWeight
                                                    End If
                                                    sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}, ", rChargeWeight, decWeightChargeQty, FormCurrency(decChargeAreaSummary))
                                                End If
                                            End If
                                            If decOverheadCharge > 0 Then
                                                sPriceDetail += String.Format("Minimum fee {0}", FormCurrency(CDec(typWeightSrch.MinimumValue)))
                                                If iPricedLines > 1 Then
                                                    If _bUseTonnesForWeightCalculation Then
                                                        rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                    Else
                                                        rChargeWeight = typCommodityDetail.ChargedWeight
                                                    End If
                                                    sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}", rChargeWeight, decWeightChargeQty, FormCurrency(decOverheadCharge))
                                                End If
                                            End If
                                        End If
                                        result.AppendLine(sPriceDetail)
                                    Else
                                        ' Without cumulative breaks the description gives any
                                        ' fixed share, the rate and resulting line charge, and any
                                        ' minimum share, in that order.
                                        sPriceDetail = ""
                                        Select Case eCalcMethod
                                            Case ePricingCalculationMethod.SIMPLE_CUBIC   'cubic based calculation
                                                If typWeightSrch.FixedValue > 0 Then
                                                    sPriceDetail += String.Format("Fixed value {0}, ", FormCurrency(CDec(typWeightSrch.FixedValue)))
                                                    If iPricedLines > 1 Then sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}, ", typLine.Metrics.Cubic, decTotalCubic, FormCurrency(decChargeAreaSummary))
                                                End If
                                                sPriceDetail += String.Format("Rated at {0} per m3 = {1}", FormCurrency(CDec(typWeightSrch.VariableValue)), FormCurrency(decLineCharge))
                                                If decOverheadCharge > 0 Then
                                                    sPriceDetail += String.Format(", Minimum fee {0}", FormCurrency(CDec(typWeightSrch.MinimumValue)))
                                                    If iPricedLines > 1 Then sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}", typLine.Metrics.Cubic, decTotalCubic, FormCurrency(decOverheadCharge))
                                                End If
                                            Case ePricingCalculationMethod.BY_WEIGHT_BREAK
                                                If typWeightSrch.FixedValue > 0 Then
                                                    sPriceDetail += String.Format("Fixed value {0}, ", FormCurrency(CDec(typWeightSrch.FixedValue)))
                                                    If iPricedLines > 1 Then
                                                        If _bUseTonnesForWeightCalculation Then
                                                            rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                        Else
                                                            rChargeWeight = typCommodityDetail.ChargedWeight
                                                        End If
                                                        sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}, ", rChargeWeight, decWeightChargeQty, FormCurrency(decChargeAreaSummary))
                                                    End If
                                                End If
                                                sPriceDetail += String.Format("Rated at {0} per unit = {1}", FormCurrency(CDec(typWeightSrch.VariableValue)), FormCurrency(decLineCharge))
                                                If decOverheadCharge > 0 Then
                                                    sPriceDetail += String.Format(", Minimum fee {0}", FormCurrency(CDec(typWeightSrch.MinimumValue)))
                                                    If iPricedLines > 1 Then
                                                        If _bUseTonnesForWeightCalculation Then
                                                            rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                        Else
                                                            rChargeWeight = typCommodityDetail.ChargedWeight
                                                        End If
                                                        sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}", rChargeWeight, decWeightChargeQty, FormCurrency(decOverheadCharge))
                                                    End If
                                                End If
                                            Case Else   'weight based calculation
                                                If typWeightSrch.FixedValue > 0 Then
                                                    sPriceDetail += String.Format("Fixed value {0}, ", FormCurrency(CDec(typWeightSrch.FixedValue)))
                                                    If iPricedLines > 1 Then
                                                        If _bUseTonnesForWeightCalculation Then
                                                            rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                        Else
                                                            rChargeWeight = typCommodityDetail.ChargedWeight
                                                        End If
                                                        sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}, ", rChargeWeight, decWeightChargeQty, FormCurrency(decChargeAreaSummary))
                                                    End If
                                                End If
                                                If _bUseTonnesForWeightCalculation Then
                                                    rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                Else
                                                    rChargeWeight = typCommodityDetail.ChargedWeight
                                                End If
                                                sPriceDetail += String.Format("Rated at {0} per {1} {2} = {3}", FormCurrency(CDec(typWeightSrch.VariableValue)), FormQty(rChargeWeight), _sCubicUOM, FormCurrency(decLineCharge))
                                                If decOverheadCharge > 0 Then
                                                    sPriceDetail += String.Format(", Minimum fee {0}", FormCurrency(CDec(typWeightSrch.MinimumValue)))
                                                    If iPricedLines > 1 Then
                                                        If _bUseTonnesForWeightCalculation Then
                                                            rChargeWeight = typCommodityDetail.ChargedWeight / 1000
                                                        Else
                                                            rChargeWeight = typCommodityDetail.ChargedWeight
                                                        End If
                                                        sPriceDetail += String.Format("Portion by ratio of {0}/{1} = {2}", rChargeWeight, decWeightChargeQty, FormCurrency(decOverheadCharge))
                                                    End If
                                                End If
                                        End Select
                                        result.AppendLine(sPriceDetail)
                                    End If

                                    ' The main code's charge becomes the line total with zero tax
                                    ' and is added to the weight price on _typCalc. Everything
                                    ' else becomes an extra charge for the associated code.
                                    If typWeightSrch.PricingCodeID = typMainPricingCode.prmPricingCode.ID Then
                                        typLine.LineTotal = CDbl(decLineCharge)
                                        typLine.LineTax = 0
                                        _typCalc.TotalWeightPrice += decLineCharge
                                    Else
                                        ' The quantity starts as the figure the last search used
                                        ' for this line.
                                        Dim decCount As Decimal = CDec(typWeightSrch.SearchQuantity)
                                        Dim decChargeAmount As Decimal
                                        ' Under WEIGHT_BY_ITEM, repeat lines for the same code add
                                        ' up. For example, a first line of quantity 2 and total 10
                                        ' plus a line of quantity 3 and charge 15 give quantity 5
                                        ' and total 25.
                                        If colSurcharges.ContainsKey(typWeightSrch.PricingCodeID) And _eOverallMethod = enumConOverallPricingMethod.WEIGHT_BY_ITEM Then
                                            'cumulative total
                                            decCount += colSurcharges.Item(typWeightSrch.PricingCodeID)._CalcQuantity
                                            decChargeAmount = CDec(colSurcharges.Item(typWeightSrch.PricingCodeID).Total + decLineCharge)
                                            bCumulativeSurchargeApplied = True
                                        ElseIf colSurcharges.ContainsKey(typWeightSrch.PricingCodeID) Then
                                            ' Under other methods a repeat line re-prices from the
                                            ' stored quantity: fixed value plus the rounded
                                            ' quantity times the rate. For example, fixed 5 and
                                            ' quantity 2 at 3 give 11.
                                            decCount = colSurcharges.Item(typWeightSrch.PricingCodeID)._CalcQuantity
                                            decChargeAmount = gcmlFunction.RoundNumber(typWeightSrch.FixedValue + gcmlFunction.RoundNumber(decCount * typWeightSrch.VariableValue, -1), -1)
                                        Else
                                            decChargeAmount = decLineCharge
                                        End If
                                        ' When EnsureExtraChargeAdded returns True, iExtraLine
                                        ' addresses the surcharge line for this code.
                                        If clsTransportPricingCommon.EnsureExtraChargeAdded(_typConnection, typConsignment, typPricingCode, typWeightSrch, decCount, iExtraLine, True) Then
                                            typConsignment.ExtraChargeLines(iExtraLine)._ChargeRequired = True
                                            ' On a manually overridden extra charge, the quantity,
                                            ' rate and total are left alone; only the required
                                            ' flag and the price message change.
                                            If typConsignment.ExtraChargeLines(iExtraLine).Override = YesNoType.No Then
                                                typConsignment.ExtraChargeLines(iExtraLine).Quantity = 1
                                                typConsignment.ExtraChargeLines(iExtraLine)._CalcQuantity = CDec(typWeightSrch.SearchQuantity)
                                                ' With a fixed value the shown rate is zero, since
                                                ' the total is not quantity times rate. This step is
                                                ' skipped when a cumulative surcharge was applied
                                                ' and the rate is already zero.
                                                If Not (bCumulativeSurchargeApplied And typConsignment.ExtraChargeLines(iExtraLine).Rate = 0) Then
                                                    If typWeightSrch.FixedValue <> 0 Then
                                                        typConsignment.ExtraChargeLines(iExtraLine).Rate = 0
                                                    Else
                                                        typConsignment.ExtraChargeLines(iExtraLine).Rate = typWeightSrch.VariableValue
                                                    End If
                                                End If
                                                typConsignment.ExtraChargeLines(iExtraLine).Total = CDbl(decChargeAmount)
                                            End If
                                            ' The first time a code is seen, its extra charge line
                                            ' is registered in colSurcharges, so later lines take
                                            ' the cumulative or re-pricing branch above.
                                            typConsignment.ExtraChargeLines(iExtraLine)._PriceMessage.Append(typWeightSrch.PricingResultDescription)
                                            'if the extra charge line has not been recorded yet, then add it
                                            If Not colSurcharges.ContainsKey(typWeightSrch.PricingCodeID) Then colSurcharges.Add(typWeightSrch.PricingCodeID, typConsignment.ExtraChargeLines(iExtraLine))
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Else
                        ' Only a failed main-code search marks lines as failed; a failed
                        ' associated-code search leaves no trace.
                        If typPricingCode Is typMainPricingCode Then
                            SetConsignmentLinesFailedWeightPricing(typConsignment, typWeightSrch, typLineChargeDetail, sErrorMessage, loadChargeLines, typMainPricingCode)
                        End If
                    End If
                Next

                ' The consignment's PricedOK is worked out again from its lines after all codes
                ' have run, unless an earlier weight-method failure has already returned.
                .PricedOK = AllConsignmentLinesPricedOK(typConsignment)
            End With
        Catch ex As Exception
            'return an error
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
