Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports DBStructure.clsTransportCostingCommon
''' <summary>
''' Each calculation method builds its pricing variables and search objects as locals, so calls on
''' one instance share only the constructor's codes, the connection, the save flag and the
''' sales-order freight charge ID.
''' </summary>
Public Class clsTransportCosting_GeneralFreight

    ''' <summary>
    ''' Pricing code chosen by the caller. Both CalculateCarrierCost overloads load it with
    ''' GetPricingCodeVars: the consignment path uses it for the per-line piece-rate searches, and
    ''' the sales-order path uses it for the weight or volume quantity-break search.
    ''' </summary>
    Private _lPieceRatePricingCode As Long
    ''' <summary>
    ''' This field and the next three hold fixed internal pricing codes. Only the constructor
    ''' assigns them, and they are passed to GetPricingCodeVars in place of a numeric code.
    ''' </summary>
    Private _eUsingBasicCharge As enumInternalPricingCode
    Private _eUsingCommissionPerc As enumInternalPricingCode
    Private _eUsingContractorProportion As enumInternalPricingCode
    Private _eUsingContractorMinimum As enumInternalPricingCode
    ''' <summary>
    ''' Starts as True. The property below and the Something property both read and write it, and
    ''' both consignment costing passes hand it to SaveCostingResult.
    ''' </summary>
    Private _bSaveCosts As Boolean = True
    ''' <summary>
    ''' Supplies the error handler, the parameter set and the database connector that every method
    ''' here goes through.
    ''' </summary>
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Stays 0 unless the constructor's lookup returns an ID. The sales-order overload only adds a
    ''' charge when this is above 0 and otherwise returns Error.
    ''' </summary>
    Private _lSalesOrderFreightChargeID As Long = 0

    ''' <summary>
    ''' Stores the connection and the caller's pricing code, fixes the four internal codes, and
    ''' looks up the sales-order freight charge once for the life of the instance.
    ''' </summary>
    Public Sub New(lPricingCodeID As Long, typConnection As IConnectionVars)
        Try
            _typConnection = typConnection

            _lPieceRatePricingCode = lPricingCodeID
            _eUsingBasicCharge = enumInternalPricingCode.CostsUsingBasicFreightMatrix

            _eUsingCommissionPerc = enumInternalPricingCode.CostingPercentOfTotal


            _eUsingContractorProportion = enumInternalPricingCode.CostsUsingContractor
            _eUsingContractorMinimum = enumInternalPricingCode.CostsUsingMinimumCostOnZone

            ' If this lookup throws, the catch below reports the error and the charge ID stays 0,
            ' while the fields assigned above keep their values.
            _lSalesOrderFreightChargeID = GetExtraChargeForFreightCosts(typConnection)
        Catch ex As Exception
            ' Uses the parameter rather than the field, so a handler is still reached even if the
            ' failure happened before the field was assigned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Passed unchanged as the save flag to SaveCostingResult for every consignment priced by
    ''' CalculateCarrierCost and CalculateOnforwardingCost.
    ''' </summary>
    Property SaveCostsPerConsignment As Boolean
        Get
            Return _bSaveCosts
        End Get
        Set(bSave As Boolean)
            _bSaveCosts = bSave
        End Set
    End Property

    ''' <summary>
    ''' Costs either one consignment or every consignment on a manifest. Delivery cost is summed
    ''' into decContractorDeliveryCost and onforwarding cost into decContractorOnforwardingCost.
    ''' Returns Found if any pricing search matched, -1 if a save, the onforwarding pass or the
    ''' method itself failed, and otherwise the enum's default.
    ''' </summary>
    Public Function CalculateCarrierCost(ByRef typConsignment As cls_TMS_Consignment, ByRef typManifest As cls_TMS_Manifest, ByRef decContractorDeliveryCost As Decimal, ByRef decContractorOnforwardingCost As Decimal) As TrueFalseErrorType
        Dim typSearchContractorZones As New cls_PricingSearch
        Dim typSearchCommissionPerc As New cls_PricingSearch
        Dim typSearchSubcontractorCost As New cls_PricingSearch
        Dim typSearchMinimumRate As New cls_PricingSearch
        Dim _decContractorDeliveryCost As Decimal
        Dim enumCalculationMethod As ePricingCalculationMethod
        Dim eManifestDate As Date
        Dim typPricingVariables_Contractor As clsNewPricingCodeVariables
        Dim typPricingVariables_Commission As clsNewPricingCodeVariables
        Dim typPricingVariables_General As clsNewPricingCodeVariables
        Dim typPricingVariables_MinimumCost As clsNewPricingCodeVariables
        Dim bIsFixedRateCostCalculation As Boolean = False
        Dim bIsQuantityRateCostCalculation As Boolean = False
        Dim bDeliverySaveFailed As Boolean = False

        ' IDs of consignments already costed in this call. The manifest query can return the same
        ' consignment more than once, and this list stops it being costed and saved twice.
        Dim listAlreadyProcessedConsignment As New List(Of Long)

        Try

            ' Loaded fresh on every call. Its table IDs are overwritten for each consignment and
            ' each line below, so it holds the last consignment's keys once the loop ends.
            Dim typPricingVariables_PieceRate As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPieceRatePricingCode, _typConnection.chlHandler, _typConnection.prmParameters, False)
            Dim typCommodityVars As New clsCommodityVariables(_typConnection)

            ' With neither input the function returns the enum's default at once. The ByRef totals
            ' are left as the caller passed them, because they are only reset further down.
            If typManifest Is Nothing And typConsignment Is Nothing Then Exit Function

            ' Four pricing-variable sets, one per fixed internal code: contractor zone percentage,
            ' commission percentage, basic charge matrix and zone minimum.
            typPricingVariables_Contractor = clsPricingCode.GetPricingCodeVars(_eUsingContractorProportion, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingVariables_Commission = clsPricingCode.GetPricingCodeVars(_eUsingCommissionPerc, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingVariables_General = clsPricingCode.GetPricingCodeVars(_eUsingBasicCharge, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingVariables_MinimumCost = clsPricingCode.GetPricingCodeVars(_eUsingContractorMinimum, _typConnection.chlHandler, _typConnection.prmParameters, False)

            '---------------------------------------------------------------------------------------------------------------------------------------------
            ' This block of code sets the pricing variables 
            '---------------------------------------------------------------------------------------------------------------------------------------------
            If typManifest IsNot Nothing Then
                ' Search templates are built from the manifest first. If a consignment is also
                ' passed, the block below replaces them and the date.
                typSearchContractorZones = typPricingVariables_Contractor.AssignValuesToPricingCode(typManifest)
                typSearchCommissionPerc = typPricingVariables_Commission.AssignValuesToPricingCode(typManifest)
                typSearchSubcontractorCost = typPricingVariables_PieceRate.AssignValuesToPricingCode(typManifest)
                typSearchMinimumRate = typPricingVariables_General.AssignValuesToPricingCode(typManifest)
                eManifestDate = typManifest.DateEntered
            End If

            ' When both a manifest and a consignment are given, the consignment's values and
            ' entered date win, but the manifest still decides which consignments are costed.
            If typConsignment IsNot Nothing Then
                typSearchContractorZones = typPricingVariables_Contractor.AssignValuesToPricingCode(typConsignment)
                typSearchCommissionPerc = typPricingVariables_Commission.AssignValuesToPricingCode(typConsignment)
                typSearchSubcontractorCost = typPricingVariables_PieceRate.AssignValuesToPricingCode(typConsignment)
                typSearchMinimumRate = typPricingVariables_General.AssignValuesToPricingCode(typConsignment)
                eManifestDate = typConsignment.DateEntered

                ' Dispatch consignment
                If typConsignment.SubcontractorID = 0 Then Exit Function
            End If

            ' The detection searches in the loop price a quantity of one. The quantity-rate pass
            ' later replaces the piece-rate search quantity with line items or weight.
            typSearchContractorZones.SearchQuantity = 1
            typSearchCommissionPerc.SearchQuantity = 1
            typSearchSubcontractorCost.SearchQuantity = 1
            typSearchMinimumRate.SearchQuantity = 1
            ' The totals are reset here so they only hold sums from this call; each consignment's
            ' cost is added to them at the end of its iteration.
            decContractorDeliveryCost = 0
            decContractorOnforwardingCost = 0

            Dim listConsignments As List(Of cls_TMS_Consignment)

            ' The manifest path loads consignments with their lines from the database. The
            ' single-consignment path wraps the caller's object, so the lines and areas filled in
            ' below end up on that object.
            If typManifest IsNot Nothing Then
                listConsignments = LoadConsignmentsForManifest(typManifest.ID)
            Else
                listConsignments = New List(Of cls_TMS_Consignment)
                listConsignments.Add(typConsignment)
            End If

            Dim lCalculationMethod As Long = 0

            ' Only the first consignment's method is used for the whole list. An empty list leaves
            ' 0, which normally matches none of the cases below.
            If listConsignments.Count > 0 Then
                lCalculationMethod = listConsignments.First._CostCalculationMethodPID
            End If

            ' Each case compares against the value that the SUBCON_COST_CALC_METHOD parameter
            ' holds for that method, and the first case that matches wins. Standard has no body,
            ' so for Standard or an unmatched value neither flag is set, and only the basic charge
            ' and the zone minimum can add cost.
            Select Case lCalculationMethod
                Case Is = CDbl(clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.Standard, ReturnTypes.ID, False, False))
                Case Is = CDbl(clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.FreightChargeDivCommissionRate, ReturnTypes.ID, False, False))
                    bIsFixedRateCostCalculation = True
                Case Is = CDbl(clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.PieceRateChargesPlusFreight, ReturnTypes.ID, False, False))
                    bIsQuantityRateCostCalculation = True
            End Select

            ' Each pass prices one consignment in full, adds it to the delivery total and saves
            ' its cost record.
            For Each typCurrConsignemnt As cls_TMS_Consignment In listConsignments

                ' Duplicates come from the manifest query, which unions consignments that are
                ' directly on the manifest with consignments inside transport packages.
                If Not listAlreadyProcessedConsignment.Contains(typCurrConsignemnt.ID) Then
                    ' dont process same record again
                    clsConsignment.PopulateReceiverArea(typCurrConsignemnt, _typConnection)
                    clsConsignment.PopulateSenderArea(typCurrConsignemnt, _typConnection)

                    ' Per-consignment accumulator. It gathers the basic charge, the commission and
                    ' the quantity-rate costs, and is then raised to the zone minimum before it is
                    ' added to the caller's total and saved.
                    _decContractorDeliveryCost = 0

                    ' Lines are only fetched when missing. Manifest consignments already carry
                    ' lines from LoadConsignmentsForManifest, so this mostly applies to a
                    ' consignment passed without lines.
                    If typCurrConsignemnt.ConsignmentLines Is Nothing OrElse typCurrConsignemnt.ConsignmentLines.Count = 0 Then
                        typCurrConsignemnt.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typCurrConsignemnt.ID, _typConnection, 1,
                                                                                                     False)
                    End If
                    ' These keys locate the piece-rate entry for this consignment. The
                    ' from-delivery zone is used as the consignment zone and the to-delivery zone
                    ' as the postcode zone group; the chargeable commodity is set per line below.
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.TransportContractor, typCurrConsignemnt.SubcontractorID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.SubcontractorZone, typCurrConsignemnt._SubcontractorZoneID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.Debtor, typCurrConsignemnt.DebtorID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.TransportMode, typCurrConsignemnt.TransportModeID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.ConsignmentZone, typCurrConsignemnt._FromDeliveryZoneID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.PostCodeZoneGroup, typCurrConsignemnt._ToDeliveryZoneID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.SenderArea, typCurrConsignemnt.SenderAreaID)
                    typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.ReceiverArea, typCurrConsignemnt.ReceiverAreaID)

                    Dim bCalcChargeableCommodityDetail As Boolean = False

                    typCurrConsignemnt.SetLineQuoteValues()
                    ' A detection pass that adds no cost. It finds whether any line's piece-rate
                    ' entry uses QtyRate and stops at the first such line; any hit marks the whole
                    ' result Found.
                    For Each typConLineCost As cls_TMS_ConsignmentLine In typCurrConsignemnt.ConsignmentLines

                        Dim typCommodityDetail = clsCommodityFunction.GetChargeableCommodity(typConLineCost.CommodityID, typConLineCost._CommodityCode,
                                                                                         _typConnection, typCommodityVars)

                        ' The chargeable commodity resolved for the line becomes the last key, so
                        ' each line can match a different piece-rate entry.
                        typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.ChargeableCommodity, typCommodityDetail.ChargeableCommodityID)

                        typPricingVariables_PieceRate.AssignToPricingSearch(typSearchSubcontractorCost, eManifestDate)
                        If typPricingVariables_PieceRate.SearchPricingValues(typSearchSubcontractorCost) = TrueFalseErrorType.Found Then
                            CalculateCarrierCost = TrueFalseErrorType.Found
                            enumCalculationMethod = typPricingVariables_PieceRate.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                            ' A missing calculation method is treated as Cost, so only an explicit
                            ' QtyRate sets the flag below.
                            If enumCalculationMethod = ePricingCalculationMethod.NONE Then
                                enumCalculationMethod = ePricingCalculationMethod.Cost
                            End If
                            bCalcChargeableCommodityDetail = (enumCalculationMethod = ePricingCalculationMethod.QtyRate)
                            ' If enumCalculationMethod = QtyRate then exit from the search
                            If bCalcChargeableCommodityDetail Then
                                Exit For
                            End If
                        End If

                    Next typConLineCost

                    ' Add on fixed rate costs for whole consigment 
                    If bCalcChargeableCommodityDetail Then
                        typPricingVariables_General.SetPricingTableID(enumPricingTableType.TransportContractor, typCurrConsignemnt.SubcontractorID)
                        typPricingVariables_General.SetPricingTableID(enumPricingTableType.SubcontractorZone, typCurrConsignemnt._SubcontractorZoneID)
                        typPricingVariables_General.SetPricingTableID(enumPricingTableType.Debtor, typCurrConsignemnt.DebtorID)
                        typPricingVariables_General.SetPricingTableID(enumPricingTableType.TransportMode, typCurrConsignemnt.TransportModeID)
                        ' Uses the entered date picked above, so a manifest's consignments are all
                        ' priced as at the same date.
                        typPricingVariables_General.AssignToPricingSearch(typSearchMinimumRate, eManifestDate)

                        If typPricingVariables_General.SearchPricingValues(typSearchMinimumRate) = TrueFalseErrorType.Found Then
                            CalculateCarrierCost = TrueFalseErrorType.Found
                            _decContractorDeliveryCost += typSearchMinimumRate.FixedValue
                        End If
                    End If


                    ' Fixed-rate method in two steps: a zone percentage of the consignment total,
                    ' then a commission percentage of that amount.
                    If bIsFixedRateCostCalculation Then
                        Dim decSubcontractorCost As Decimal = 0
                        ' Looks up the zone by the consignment's ChargeZoneID. The piece-rate
                        ' search uses _SubcontractorZoneID instead.
                        typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.SubContractorZone, typCurrConsignemnt.ChargeZoneID)
                        typPricingVariables_Contractor.AssignToPricingSearch(typSearchContractorZones, eManifestDate)
                        If typPricingVariables_Contractor.SearchPricingValues(typSearchContractorZones) = TrueFalseErrorType.Found Then
                            CalculateCarrierCost = TrueFalseErrorType.Found
                            ' FixedValue is read as a percentage. For example, 20 with a
                            ' consignment total of 500 gives 20 / 100 * 500 = 100. If no zone
                            ' entry is found this stays 0.
                            decSubcontractorCost = typSearchContractorZones.FixedValue / 100 * typCurrConsignemnt.Total
                        End If

                        ' No table IDs are set here, so the commission entry is matched only on
                        ' the template values. For example, FixedValue 80 on the 100 above adds
                        ' 80; with no zone match it adds 0, but a commission hit still sets Found.
                        typPricingVariables_Commission.AssignToPricingSearch(typSearchCommissionPerc, eManifestDate)
                        If typPricingVariables_Commission.SearchPricingValues(typSearchCommissionPerc) = TrueFalseErrorType.Found Then
                            CalculateCarrierCost = TrueFalseErrorType.Found
                            _decContractorDeliveryCost += typSearchCommissionPerc.FixedValue / 100 * decSubcontractorCost
                        End If
                    End If

                    ' Quantity rate costs per consignment line
                    If bIsQuantityRateCostCalculation Then
                        Dim decQuantityRateCost As Decimal = 0
                        For Each typConsignmentLine As cls_TMS_ConsignmentLine In typCurrConsignemnt.ConsignmentLines
                            decQuantityRateCost = 0
                            Dim typCDetail = clsCommodityFunction.GetChargeableCommodity(typConsignmentLine.CommodityID, typConsignmentLine._CommodityCode,
                                                                                         _typConnection, typCommodityVars)

                            typPricingVariables_PieceRate.SetPricingTableID(enumPricingTableType.ChargeableCommodity, typCDetail.ChargeableCommodityID)
                            ' The first search uses the line's item count as its quantity, and
                            ' that search decides the calculation method.
                            typSearchSubcontractorCost.SearchQuantity = CDbl(typConsignmentLine.Metrics.Items)
                            typPricingVariables_PieceRate.AssignToPricingSearch(typSearchSubcontractorCost, eManifestDate)
                            If typPricingVariables_PieceRate.SearchPricingValues(typSearchSubcontractorCost) = TrueFalseErrorType.Found Then
                                CalculateCarrierCost = TrueFalseErrorType.Found
                                enumCalculationMethod = typPricingVariables_PieceRate.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                                If enumCalculationMethod = ePricingCalculationMethod.NONE Then enumCalculationMethod = ePricingCalculationMethod.Cost
                                ' QtyRate and TotalItemWeightBreak entries are searched again by
                                ' the line's weight, so the figures read below come from the
                                ' weight-based match.
                                If enumCalculationMethod = ePricingCalculationMethod.QtyRate Then
                                    typSearchSubcontractorCost.SearchQuantity = typConsignmentLine.Metrics.Weight
                                    typPricingVariables_PieceRate.SearchPricingValues(typSearchSubcontractorCost)
                                ElseIf enumCalculationMethod = ePricingCalculationMethod.TotalItemWeightBreak Then
                                    ' For calculating subcontractor costs for total items weight break then use the weight of the item         
                                    typSearchSubcontractorCost.SearchQuantity = typConsignmentLine.Metrics.Weight
                                    typPricingVariables_PieceRate.SearchPricingValues(typSearchSubcontractorCost)
                                End If
                                If enumCalculationMethod = ePricingCalculationMethod.QtyRate Then
                                    ' QtyRate multiplies by weight. For example, FixedValue 5 and
                                    ' VariableValue 2 on a 10 kg line give 5 + 2 * 10 = 25.
                                    decQuantityRateCost = typSearchSubcontractorCost.FixedValue + (typSearchSubcontractorCost.VariableValue * typConsignmentLine.Metrics.Weight)
                                ElseIf enumCalculationMethod = ePricingCalculationMethod.TotalItemWeightBreak Then
                                    ' Subcon rate for weight ranges is a rate applied for every item, therefore use number of items instead of the weight,"variablevalue" represents the basic charge which is verified when using this calc method
                                    decQuantityRateCost = typSearchSubcontractorCost.FixedValue + (typSearchSubcontractorCost.VariableValue * typConsignmentLine.Metrics.Items)

                                    ' Writes the reference, rate, item count and weight to debug
                                    ' output only; it has no effect on the cost.
                                    clsCommonFunctions.DebugWriteline("TransCost352, con_ref:" & typCurrConsignemnt.Consignment_Reference & " ItemWeightBreak, Rate " & typSearchSubcontractorCost.VariableValue & " * Items" & typConsignmentLine.Metrics.Items & " (wgt:" & typConsignmentLine.Metrics.Weight & ")")

                                Else
                                    ' Cost and any other method multiply by items. For example,
                                    ' FixedValue 5 and VariableValue 2 on 3 items give 5 + 2 * 3 =
                                    ' 11.
                                    decQuantityRateCost = typSearchSubcontractorCost.FixedValue + (typSearchSubcontractorCost.VariableValue * typConsignmentLine.Metrics.Items)

                                End If

                                ' Use minimum charge for any value less than it
                                If decQuantityRateCost < typSearchSubcontractorCost.MinimumValue Then
                                    ' For example, a computed 11 with a MinimumValue of 15 becomes
                                    ' 15. This floor applies per line and only when the line's
                                    ' entry was found.
                                    decQuantityRateCost = typSearchSubcontractorCost.MinimumValue
                                End If
                            End If
                            ' Subcontractor cost = qantity rate cost
                            _decContractorDeliveryCost += decQuantityRateCost
                        Next
                    End If

                    ' Check for minimum charge using the new CostCalculationMethod
                    If Not typPricingVariables_MinimumCost Is Nothing Then
                        ' The zone minimum is a floor on the whole consignment, covering the basic
                        ' charge, commission and line costs together. It is the only search here
                        ' dated by DeliveryDate instead of the entered date.
                        Dim typSearchMinimumCharge As New cls_PricingSearch
                        typSearchMinimumCharge = typPricingVariables_MinimumCost.AssignValuesToPricingCode(typCurrConsignemnt)
                        typPricingVariables_MinimumCost.SetPricingTableID(enumPricingTableType.TransportContractor, typCurrConsignemnt.SubcontractorID)
                        typPricingVariables_MinimumCost.SetPricingTableID(enumPricingTableType.SubcontractorZone, typCurrConsignemnt._SubcontractorZoneID)
                        typPricingVariables_MinimumCost.SetPricingTableID(enumPricingTableType.Debtor, typCurrConsignemnt.DebtorID)
                        typPricingVariables_MinimumCost.SetPricingTableID(enumPricingTableType.TransportMode, typCurrConsignemnt.TransportModeID)
                        typPricingVariables_MinimumCost.AssignToPricingSearch(typSearchMinimumCharge, typCurrConsignemnt.DeliveryDate)
                        ' Set after AssignToPricingSearch, so the minimum is always looked up for
                        ' a quantity of one.
                        typSearchMinimumCharge.SearchQuantity = 1
                        If typPricingVariables_MinimumCost.SearchPricingValues(typSearchMinimumCharge) = TrueFalseErrorType.Found Then
                            ' For example, 40 computed against a minimum of 55 becomes 55, while
                            ' 70 stays 70. A match here does not change the return value.
                            If typSearchMinimumCharge.FixedValue > CDbl(_decContractorDeliveryCost) Then
                                _decContractorDeliveryCost = CDec(typSearchMinimumCharge.FixedValue)
                            End If
                        End If
                    End If

                    ' Subcon cost has been calculated correcty
                    decContractorDeliveryCost += _decContractorDeliveryCost

                    ' Create a cost record
                    Dim typNewCost As cls_TMS_ConsignmentCost = Nothing
                    ' SaveCostingResult is called for every processed consignment, even when the
                    ' cost is 0. A failed save makes the result -1 after the loop, which carries on
                    ' with the remaining consignments.
                    If SaveCostingResult(typCurrConsignemnt, _decContractorDeliveryCost, CostDetail.Subcontractor, SaveCostsPerConsignment, _typConnection,
                                         typNewCost) <> TrueFalseErrorType.Found Then
                        ' Recording the failure instead of returning lets the remaining
                        ' consignments still be costed and saved.
                        bDeliverySaveFailed = True
                    End If

                    ' Add the newly created cost record to the object model (if passed in)
                    If typConsignment IsNot Nothing AndAlso typNewCost IsNot Nothing Then
                        ' The record is cloned onto the consignment passed in. When a manifest was
                        ' also given, each iteration overwrites it, so it ends up holding the last
                        ' consignment's record.
                        typConsignment.ConsignmentCosts = typNewCost.Clone()
                    End If

                    ' Dont run this for the cosignment again next time round
                    listAlreadyProcessedConsignment.Add(typCurrConsignemnt.ID)
                End If

            Next typCurrConsignemnt

            ' A failed save replaces any Found result with -1.
            If bDeliverySaveFailed Then CalculateCarrierCost = -1

            ' Onforwarding is priced from the same inputs and may only downgrade the result to -1.
            ' It is not reached after the early exits above or an exception.
            If CalculateOnforwardingCost(typConsignment, typManifest, decContractorOnforwardingCost) = -1 Then CalculateCarrierCost = -1

        Catch ex As Exception
            ' Any exception ends the call with -1. The ByRef totals keep whatever had been added
            ' before the failure, and onforwarding is skipped.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            CalculateCarrierCost = -1
        End Try

    End Function

    ''' <summary>
    ''' Prices onforwarding for one consignment or every consignment on a manifest, in the same way
    ''' as the carrier pass but with the two onforwarding codes. It adds an optional fixed charge
    ''' and a cost per line, and saves one OnForwarding cost record per consignment. Returns Found
    ''' on any match, -1 on failure, and 0 otherwise.
    ''' </summary>
    Private Function CalculateOnforwardingCost(ByRef typConsignment As cls_TMS_Consignment, ByRef typManifest As cls_TMS_Manifest, ByRef decContractorOnforwardingCost As Decimal) As TrueFalseErrorType
        Dim typSearchContractorZones As New cls_PricingSearch
        Dim typSearchMinimumRate As New cls_PricingSearch
        Dim decContractorFreightCost As Decimal
        Dim enumCalculationMethod As ePricingCalculationMethod
        Dim eManifestDate As Date
        Dim typPricingVariables_Contractor As clsNewPricingCodeVariables
        Dim typPricingVariables_Minimum As clsNewPricingCodeVariables
        Dim listAlreadyProcessedConsignment As New List(Of Long)
        Dim bOnforwardingSaveFailed As Boolean = False
        ' Stays 0 when no search matches, so the caller's -1 check only reacts to real failures.
        CalculateOnforwardingCost = 0

        Try

            Dim typCommodityVars As New clsCommodityVariables(_typConnection)

            ' Unlike the carrier pass, there is no early exit for a missing subcontractor; the
            ' consignment is priced with whatever ID it carries.
            If typManifest Is Nothing And typConsignment Is Nothing Then Exit Function

            ' The contractor code prices the lines, and the minimum code supplies the fixed charge
            ' added when a QtyRate entry is found.
            typPricingVariables_Contractor = clsPricingCode.GetPricingCodeVars(enumInternalPricingCode.CostsUsingContractorOnforwarding, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingVariables_Minimum = clsPricingCode.GetPricingCodeVars(enumInternalPricingCode.CostsUsingContractorOnforwardingMinimum, _typConnection.chlHandler, _typConnection.prmParameters, False)

            If typManifest IsNot Nothing Then
                typSearchContractorZones = typPricingVariables_Contractor.AssignValuesToPricingCode(typManifest)
                typSearchMinimumRate = typPricingVariables_Minimum.AssignValuesToPricingCode(typManifest)
                eManifestDate = typManifest.DateEntered
            End If

            ' As in the carrier pass, a consignment that is passed in overrides the manifest's
            ' templates and date.
            If typConsignment IsNot Nothing Then
                typSearchContractorZones = typPricingVariables_Contractor.AssignValuesToPricingCode(typConsignment)
                typSearchMinimumRate = typPricingVariables_Minimum.AssignValuesToPricingCode(typConsignment)
                eManifestDate = typConsignment.DateEntered
            End If

            typSearchContractorZones.SearchQuantity = 1
            typSearchMinimumRate.SearchQuantity = 1
            ' Reset here so the caller's onforwarding total holds only this call's sums.
            decContractorOnforwardingCost = 0

            Dim listConsignments As List(Of cls_TMS_Consignment)

            ' The manifest's consignments are queried and loaded again, independently of the
            ' carrier pass.
            If typManifest IsNot Nothing Then
                listConsignments = LoadConsignmentsForManifest(typManifest.ID)
            Else
                listConsignments = New List(Of cls_TMS_Consignment)
                listConsignments.Add(typConsignment)
            End If

            Dim lCalculationMethod As Long = 0

            If listConsignments.Count > 0 Then
                lCalculationMethod = listConsignments.First._CostCalculationMethodPID
            End If

            For Each typCurrConsignemnt As cls_TMS_Consignment In listConsignments

                ' Reset before the duplicate check, so a skipped duplicate contributes 0 rather
                ' than the previous consignment's cost.
                decContractorFreightCost = 0

                If Not listAlreadyProcessedConsignment.Contains(typCurrConsignemnt.ID) Then
                    ' dont process same record again

                    If typCurrConsignemnt.ConsignmentLines Is Nothing OrElse typCurrConsignemnt.ConsignmentLines.Count = 0 Then
                        typCurrConsignemnt.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typCurrConsignemnt.ID, _typConnection, 1,
                                                                                                     False)
                    End If
                    ' Only four keys are set here, so onforwarding entries are matched on
                    ' contractor, zone, debtor, mode and, per line, commodity.
                    typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.TransportContractor, typCurrConsignemnt.SubcontractorID)
                    typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.SubcontractorZone, typCurrConsignemnt._SubcontractorZoneID)
                    typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.Debtor, typCurrConsignemnt.DebtorID)
                    typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.TransportMode, typCurrConsignemnt.TransportModeID)

                    Dim bCalcByUnit As Boolean = False

                    Dim typCommodityDetail As cls_ConsignmentLineCommodityChargeDetail

                    ' Detection pass: it stops at the first line whose entry uses QtyRate and adds
                    ' no cost itself.
                    For Each typConLine As cls_TMS_ConsignmentLine In typCurrConsignemnt.ConsignmentLines

                        typCommodityDetail = clsCommodityFunction.GetChargeableCommodity(typConLine.CommodityID, typConLine._CommodityCode,
                                                                                             _typConnection, typCommodityVars)

                        typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.ChargeableCommodity, typCommodityDetail.ChargeableCommodityID)

                        typPricingVariables_Contractor.AssignToPricingSearch(typSearchContractorZones, eManifestDate)
                        ' Same search as the costing loop below, apart from the extra False
                        ' argument.
                        If typPricingVariables_Contractor.SearchPricingValues(typSearchContractorZones, False) = TrueFalseErrorType.Found Then

                            CalculateOnforwardingCost = TrueFalseErrorType.Found

                            enumCalculationMethod = typPricingVariables_Contractor.GetFeedBackEnum(enumPricingTableType.CalculationMethod)

                            If enumCalculationMethod = ePricingCalculationMethod.NONE Then
                                enumCalculationMethod = ePricingCalculationMethod.Cost
                            End If

                            bCalcByUnit = (enumCalculationMethod = ePricingCalculationMethod.QtyRate)
                            If bCalcByUnit Then
                                Exit For
                            End If

                        End If
                    Next

                    ' One fixed charge per consignment from the onforwarding minimum code, added
                    ' before the line costs.
                    If bCalcByUnit Then
                        typPricingVariables_Minimum.SetPricingTableID(enumPricingTableType.TransportContractor, typCurrConsignemnt.SubcontractorID)
                        typPricingVariables_Minimum.SetPricingTableID(enumPricingTableType.SubcontractorZone, typCurrConsignemnt._SubcontractorZoneID)
                        typPricingVariables_Minimum.SetPricingTableID(enumPricingTableType.Debtor, typCurrConsignemnt.DebtorID)
                        typPricingVariables_Minimum.SetPricingTableID(enumPricingTableType.TransportMode, typCurrConsignemnt.TransportModeID)
                        typPricingVariables_Minimum.AssignToPricingSearch(typSearchMinimumRate, eManifestDate)
                        If typPricingVariables_Minimum.SearchPricingValues(typSearchMinimumRate) = TrueFalseErrorType.Found Then
                            CalculateOnforwardingCost = TrueFalseErrorType.Found
                            decContractorFreightCost += typSearchMinimumRate.FixedValue
                        End If
                    End If

                    ' Costing pass over every line, regardless of where the detection pass
                    ' stopped.
                    For Each typConLine In typCurrConsignemnt.ConsignmentLines

                        typCommodityDetail = clsCommodityFunction.GetChargeableCommodity(typConLine.CommodityID, typConLine._CommodityCode,
                                                                                             _typConnection, typCommodityVars)

                        typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.ChargeableCommodity, typCommodityDetail.ChargeableCommodityID)

                        ' Items are the search quantity for every line. Unlike the carrier pass,
                        ' there is no second search by weight.
                        typSearchContractorZones.SearchQuantity = CDbl(typConLine.Metrics.Items)
                        typPricingVariables_Contractor.AssignToPricingSearch(typSearchContractorZones, eManifestDate)
                        If typPricingVariables_Contractor.SearchPricingValues(typSearchContractorZones) = TrueFalseErrorType.Found Then
                            CalculateOnforwardingCost = TrueFalseErrorType.Found
                            enumCalculationMethod = typPricingVariables_Contractor.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                            If enumCalculationMethod = ePricingCalculationMethod.NONE Then
                                enumCalculationMethod = ePricingCalculationMethod.Cost
                            End If
                            If enumCalculationMethod = ePricingCalculationMethod.QtyRate Then
                                ' For example, FixedValue 3 and VariableValue 0.5 on a 40 kg line
                                ' add 3 + 0.5 * 40 = 23.
                                decContractorFreightCost += typSearchContractorZones.FixedValue + (typSearchContractorZones.VariableValue * typConLine.Metrics.Weight)
                            Else
                                ' For example, FixedValue 3 and VariableValue 1.5 on 4 items add 3
                                ' + 1.5 * 4 = 9. No per-line minimum is applied in this pass.
                                decContractorFreightCost += typSearchContractorZones.FixedValue + (typSearchContractorZones.VariableValue * typConLine.Metrics.Items)
                            End If
                        End If
                    Next

                    ' Save alonside the records
                    decContractorOnforwardingCost += decContractorFreightCost

                    ' Filled by SaveCostingResult with the record it created, if any, and cloned
                    ' onto the caller's consignment below.
                    Dim typNewCost As cls_TMS_ConsignmentCost = Nothing
                    ' Called for every processed consignment, even when the cost is 0. A failure
                    ' makes the result -1 after the loop, which continues.
                    If SaveCostingResult(typCurrConsignemnt, decContractorFreightCost, CostDetail.OnForwarding, SaveCostsPerConsignment, _typConnection,
                                             typNewCost) <> TrueFalseErrorType.Found Then
                        ' Recording the failure lets the remaining consignments still be saved;
                        ' the result becomes -1 after the loop.
                        bOnforwardingSaveFailed = True
                    End If

                    ' Add the newly created cost record to the object model (if passed in)
                    If typConsignment IsNot Nothing AndAlso typNewCost IsNot Nothing Then
                        ' As in the carrier pass, when a manifest is also given the last
                        ' consignment's record is the one left on the object.
                        typConsignment.ConsignmentCosts = typNewCost.Clone()
                    End If

                    ' Dont run this for the cosignment again next time round
                    listAlreadyProcessedConsignment.Add(typCurrConsignemnt.ID)
                End If
            Next typCurrConsignemnt

            ' A save failure overrides any Found result.
            If bOnforwardingSaveFailed Then CalculateOnforwardingCost = -1

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Exceptions end the pass with -1, and the caller turns that into a -1 carrier result.
            CalculateOnforwardingCost = -1
        End Try

    End Function

    ''' <summary>
    ''' Loads every consignment on a manifest together with its lines. Returns an empty list when
    ''' the manifest has none or the query fails. An exception partway through also returns an
    ''' empty list.
    ''' </summary>
    Private Function LoadConsignmentsForManifest(lManifestID As Long) As List(Of cls_TMS_Consignment)
        ' Created up front so callers always get a list back, even after a failure.
        Dim listConsignments As New List(Of cls_TMS_Consignment)

        Try
            Dim strSQL As String = ""
            strSQL = GetSQLConsignmentsOnManifest(lManifestID)

            ' One row per consignment occurrence, joined with the fields the costing passes need.
            Dim dtsAllConsignment As DataSet = _typConnection.dbcConnector.GetDataSet(strSQL)

            ' Rows are only read when the connector reports the dataset as not empty.
            If _typConnection.dbcConnector.DatasetIsEmpty(dtsAllConsignment) = TrueFalseErrorType.None Then
                For intRow As Integer = 0 To dtsAllConsignment.Tables(0).Rows.Count - 1
                    ' Builds the consignment from the row at intRow of the first table.
                    Dim typConsignment As cls_TMS_Consignment = clsConsignment.Populate_TMS_Consignment(dtsAllConsignment, _typConnection, intRow)
                    ' The zone and calculation-method columns come from joins and are copied onto
                    ' the fields that CalculateCarrierCost reads. Because Val is applied to the
                    ' text, a NULL from a left join becomes 0.
                    typConsignment._SubcontractorZoneID = CLng(Val(dtsAllConsignment.Tables(0).Rows(intRow)("SubcontractorZoneID").ToString))
                    typConsignment._CostCalculationMethodPID = CLng(Val(dtsAllConsignment.Tables(0).Rows(intRow)("CostCalculationMethodPID").ToString))
                    ' The plain ID column is the consignment's own ID from C.*, because the
                    ' manifest and postcode IDs are aliased. Loading lines here lets the costing
                    ' passes skip their own line fetch.
                    typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(CLng(dtsAllConsignment.Tables(0).Rows(intRow)("ID")),
                                                                                             _typConnection, 1, False)
                    listConsignments.Add(typConsignment)
                Next
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            listConsignments.Clear()
        End Try


        Return listConsignments
    End Function

    ''' <summary>
    ''' Builds a query returning the consignments on a manifest with sender and receiver postcode
    ''' IDs, the subcontractor zone, the manifest's subcontractor, that subcontractor's cost
    ''' calculation method and formatted addresses. On an error the handler is called and whatever
    ''' was assigned is returned.
    ''' </summary>
    Private Function GetSQLConsignmentsOnManifest(lManifestID As Long) As String
        Dim _strSQL As String = String.Empty

        Try
            ' The derived table joins consignments listed directly on manifest lines with
            ' consignments inside transport packages on the manifest. DISTINCT only removes
            ' repeats within each half and UNION ALL keeps repeats across them, which is why the
            ' costing loops skip IDs they have already seen. Postcodes are matched on both
            ' postcode and suburb, and the zone comes from an active zone line for the manifest's
            ' subcontractor whose postcode is the receiver's.
            _strSQL = "SELECT " + vbNewLine + "   SPC.ID AS SenderPostcodeID " + vbNewLine +
                                     "   ,RPC.ID AS ReceiverPostcodeID " + vbNewLine +
                                     "   ,SZL.SubcontractorZoneID " + vbNewLine +
                                     "   ,MAN.SubcontractorID " + vbNewLine +
                                     "   ,MAN.ID AS ManifestID " + vbNewLine +
                                     "   ,SUBBIE.CostCalculationMethodPID " + vbNewLine +
                                     "   ,C.* " + vbNewLine +
                                     "   ,CAST(SA.Address AS NVARCHAR(MAX)) +' '+ SA.Suburb +' '+SA.Postcode  AS SenderAddress " + vbNewLine +
                                     "   ,CAST(RA.Address AS NVARCHAR(MAX)) +' '+ RA.Suburb +' '+RA.Postcode  AS ReceiverAddress " + vbNewLine +
                                     "FROM TMS_Manifest MAN " + vbNewLine +
                                     "INNER JOIN (SELECT DISTINCT ManifestLine.ConsignmentID, ManifestLine.ManifestID " + vbNewLine +
                                     vbTab & vbTab & vbTab & "FROM TMS_ManifestLine AS ManifestLine" + vbNewLine +
                                     "           WHERE ManifestID = " & lManifestID &
                                     "           AND ManifestLine.ConsignmentID > 0 " + vbNewLine +
                                     "           UNION ALL " + vbNewLine +
                                     "           SELECT DISTINCT TMS_TransportPackageLine.ConsignmentID, ManifestLine.ManifestID " + vbNewLine +
                                     vbTab & vbTab & vbTab & "FROM TMS_ManifestLine AS ManifestLine" + vbNewLine +
                                     "           INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPAckageID = ManifestLine.TransportPackageID " +
                                     "           WHERE ManifestLine.ManifestID = " & lManifestID &
                                     "           AND ManifestLine.TransportPackageID > 0) AS ManifestLine ON ManifestLine.ManifestID = MAN.ID " + vbNewLine +
                                     "LEFT JOIN TMS_Consignment C ON C.ID = ManifestLine.ConsignmentID " + vbNewLine +
                                     "LEFT JOIN Address SA ON SA.ID = C.SenderAddressID " + vbNewLine +
                                     "LEFT JOIN Address RA ON RA.ID = C.ReceiverAddressID " + vbNewLine +
                                     "LEFT JOIN Postcode SPC ON SPC.Postcode = SA.Postcode " + vbNewLine +
                                     "   AND SPC.Suburb = SA.Suburb  " + vbNewLine +
                                     "LEFT JOIN Postcode RPC ON RPC.Postcode = RA.Postcode " + vbNewLine +
                                     "   AND RPC.Suburb = RA.Suburb  " + vbNewLine +
                                     "LEFT JOIN  " + vbNewLine +
                                     "(SELECT SZ.*,SZL.PostCodeID,SZL.SubcontractorZoneID  " + vbNewLine +
                                     vbTab & "FROM TMS_SubcontractorZoneLine SZL  " + vbNewLine +
                                     vbTab & "LEFT JOIN TMS_SubcontractorZone SZ ON SZ.ID = SZL.SubcontractorZoneID  " + vbNewLine +
                                     vbTab & "WHERE  SZ.Active = 1  " + vbNewLine +
                                     ") AS SZL ON SZL.SubcontractorID   = MAN.SubcontractorID AND SZL.PostCodeID  = RPC.ID " + vbNewLine +
                                     "LEFT JOIN TMS_Subcontractor SUBBIE ON SUBBIE.ID = MAN.SubcontractorID " + vbNewLine +
                                     " WHERE MAN.ID = " & lManifestID & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _strSQL
    End Function
    Private Function GetSQLConsignmentsSubcontractorExtras(lConsignmentID As Long) As String
        Dim _strSQL As String = String.Empty

        Try
            _strSQL = "SELECT " + vbNewLine + "   SPC.ID AS SenderPostcodeID " + vbNewLine +
                                     "   ,RPC.ID AS ReceiverPostcodeID " + vbNewLine +
                                     "   ,SZL.SubcontractorZoneID " + vbNewLine +
                                     "   ,C.SubcontractorID " + vbNewLine +
                                     "   ,SUBBIE.CostCalculationMethodPID " + vbNewLine +
                                     "   ,C.* " + vbNewLine +
                                     "   ,CAST(SA.Address AS NVARCHAR(MAX)) +' '+ SA.Suburb +' '+SA.Postcode  AS SenderAddress " + vbNewLine +
                                     "   ,CAST(RA.Address AS NVARCHAR(MAX)) +' '+ RA.Suburb +' '+RA.Postcode  AS ReceiverAddress " + vbNewLine +
                                     "FROM TMS_Consignment C  " + vbNewLine +
                                     "LEFT JOIN Address SA ON SA.ID = C.SenderAddressID " + vbNewLine +
                                     "LEFT JOIN Address RA ON RA.ID = C.ReceiverAddressID " + vbNewLine +
                                     "LEFT JOIN Postcode SPC ON SPC.Postcode = SA.Postcode " + vbNewLine +
                                     "   AND SPC.Suburb = SA.Suburb  " + vbNewLine +
                                     "LEFT JOIN Postcode RPC ON RPC.Postcode = RA.Postcode " + vbNewLine +
                                     "   AND RPC.Suburb = RA.Suburb  " + vbNewLine +
                                     "LEFT JOIN  " + vbNewLine +
                                     "(SELECT SZ.*,SZL.PostCodeID,SZL.SubcontractorZoneID  " + vbNewLine +
                                     vbTab & "FROM TMS_SubcontractorZoneLine SZL  " + vbNewLine +
                                     vbTab & "LEFT JOIN TMS_SubcontractorZone SZ ON SZ.ID = SZL.SubcontractorZoneID  " + vbNewLine +
                                     vbTab & "WHERE  SZ.Active = 1  " + vbNewLine +
                                     ") AS SZL ON SZL.SubcontractorID   = C.SubcontractorID AND SZL.PostCodeID  = RPC.ID " + vbNewLine +
                                     "LEFT JOIN TMS_Subcontractor SUBBIE ON SUBBIE.ID = C.SubcontractorID " + vbNewLine +
                                     " WHERE C.ID = " & lConsignmentID & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _strSQL
    End Function

    ''' <summary>
    ''' Reads and writes the same flag as SaveCostsPerConsignment, so setting either changes what
    ''' both return and what the costing saves receive.
    ''' </summary>
    Public Property Something As Boolean
        Get
            Return _bSaveCosts
        End Get
        Set(bSave As Boolean)
            _bSaveCosts = bSave
        End Set
    End Property


    ''' <summary>
    ''' Prices a sales order's contractor freight from the piece-rate pricing code and adds it as a
    ''' charge on the order. Onforwarding is not priced here; its ByRef total is only zeroed.
    ''' Returns the search result, Error when no freight charge ID exists, and -1 on an exception.
    ''' </summary>
    Public Function CalculateCarrierCost(ByRef typSalesOrder As cls_SalesOrder, ByRef decContractorDeliveryCost As Decimal, ByRef decContractorOnforwardingCost As Decimal) As TrueFalseErrorType


        Dim typSearchSubcontractorCost As cls_PricingSearch
        Dim _decContractorDeliveryCost As Decimal
        Dim enumCalculationMEthod As ePricingCalculationMethod
        Dim eManifestDate As Date
        Dim eSOCalcResult As TrueFalseErrorType

        Try

            '---------------------------------------------------------------------------------------------------------------------------------------------
            ' Set up pricing code and searches for the following Pricing code variable sets 

            Dim typPricingVariables_Contractor As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPieceRatePricingCode, _typConnection.chlHandler, _typConnection.prmParameters, False)

            Dim typCommodityVars As New clsCommodityVariables(_typConnection)

            ' A missing sales order returns the enum's default and leaves both ByRef totals
            ' untouched.
            If typSalesOrder Is Nothing Then Exit Function

            If typSalesOrder IsNot Nothing Then
                typSearchSubcontractorCost = typPricingVariables_Contractor.AssignValuesToPricingCode(typSalesOrder)
                eManifestDate = typSalesOrder.DateEntered

                ' Dispatch sales order
                If typSalesOrder.SubcontractorID = 0 Then Exit Function
            End If

            ' A placeholder quantity: it is replaced by the total weight before the search runs.
            typSearchSubcontractorCost.SearchQuantity = 1

            ' Totals are cleared only once the order is known to have a subcontractor.
            decContractorDeliveryCost = 0
            decContractorOnforwardingCost = 0
            _decContractorDeliveryCost = 0

            ' Keys the search by subcontractor, transport mode, subcontractor zone and the order's
            ' customer as debtor.
            typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.TransportContractor, typSalesOrder.SubcontractorID)

            typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.TransportMode, typSalesOrder.TransportModeID)

            ' The zone is resolved from the order itself, because there is no manifest query to
            ' supply it.
            Dim typSubcontractorZone As cls_TMS_SubcontractorZone = clsSalesOrder.GetSubcontractorZone(typSalesOrder, _typConnection)
            typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.SubcontractorZone, typSubcontractorZone.ID)
            typPricingVariables_Contractor.SetPricingTableID(enumPricingTableType.Debtor, typSalesOrder.CustomerID)

            ' The first search always uses total weight; its matched entry supplies the
            ' calculation method and quantity breaks.
            typSearchSubcontractorCost.SearchQuantity = CDbl(typSalesOrder.GetTotalWeight())
            typPricingVariables_Contractor.AssignToPricingSearch(typSearchSubcontractorCost, eManifestDate)
            ' Kept as the return value, so a not-found search is reported even when a charge is
            ' still added.
            eSOCalcResult = typPricingVariables_Contractor.SearchPricingValues(typSearchSubcontractorCost)

            Dim bCalculateMinimumCharge As Boolean
            If eSOCalcResult = TrueFalseErrorType.Found Then
                enumCalculationMEthod = typPricingVariables_Contractor.GetFeedBackEnum(enumPricingTableType.CalculationMethod)

                ' Set up costing result on carriage cost
                If enumCalculationMEthod = ePricingCalculationMethod.NONE Then
                    enumCalculationMEthod = ePricingCalculationMethod.Cost
                End If

                ' QtyRate keeps weight as the quantity, and Volume switches it to total volume.
                ' Any other method keeps weight.
                Select Case enumCalculationMEthod
                    Case ePricingCalculationMethod.QtyRate
                        _decContractorDeliveryCost = 0
                        typSearchSubcontractorCost.SearchQuantity = CDbl(typSalesOrder.GetTotalWeight())

                    Case ePricingCalculationMethod.Volume
                        _decContractorDeliveryCost = 0
                        typSearchSubcontractorCost.SearchQuantity = CDbl(typSalesOrder.GetTotalVolume())

                End Select

                ' Takes the first break with QtyFrom <= quantity < QtyTo. For example, 250 against
                ' a 200 to 500 break with FixedValue 30 and ValuePerUnit 0.1 gives 30 + 250 * 0.1
                ' = 55, while exactly 500 falls through to the next break. For Volume, the volume
                ' is matched against the breaks found by the weight search. No matching break
                ' leaves the cost at 0.
                For Each typQtyBreaks As cls_PricingQuantityBreak In typSearchSubcontractorCost.QtyBreaks.ToList()
                    If typSearchSubcontractorCost.SearchQuantity >= CDbl(typQtyBreaks.QtyFrom) And typSearchSubcontractorCost.SearchQuantity < CDbl(typQtyBreaks.QtyTo) Then
                        _decContractorDeliveryCost = CDec(typQtyBreaks.FixedValue + (typSearchSubcontractorCost.SearchQuantity * typQtyBreaks.ValuePerUnit))
                        Exit For
                    End If
                Next

                ' A found entry tells AddChargeToSalesOrder to apply its minimum-charge handling;
                ' not found passes False with a cost of 0.
                bCalculateMinimumCharge = True
            Else
                bCalculateMinimumCharge = False
            End If

            ' Subcon cost has been calculated correcty
            decContractorDeliveryCost += _decContractorDeliveryCost

            ' Add charge on sales order, although it wont be save immediatelty
            If _lSalesOrderFreightChargeID > 0 Then
                ' The charge is added to the order object only; the result is the pricing search's
                ' outcome.
                AddChargeToSalesOrder(typSalesOrder, _lSalesOrderFreightChargeID, bCalculateMinimumCharge, decContractorDeliveryCost, _typConnection)
                CalculateCarrierCost = eSOCalcResult
            Else
                ' Without a freight charge ID nothing is added, but the computed cost is still
                ' returned through decContractorDeliveryCost.
                CalculateCarrierCost = TrueFalseErrorType.Error
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception returns -1 after reporting; any charge added before the failure stays
            ' on the order.
            CalculateCarrierCost = -1
        End Try

    End Function
End Class
