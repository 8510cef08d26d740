' Builds the automatic extra charge lines for a consignment from its associated pricing codes.
' Each code is checked against consignment flags, sender/receiver defaults and freight types to
' decide whether the charge applies and what quantity to search with. Required codes go through a
' pricing search, with a per-product pass, a retry and a UOM-based quantity change where the code
' calls for them, and the matching extra charge line is then attached, marked or zeroed. After the
' loop it adds fuel levy, consignment minimum, hand unload and branch charges. It then keeps only
' required or overridden lines and records failures in ExtraChargeCalcDescription and
' ExtraChargesPricedOK.
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports DBConnector
Imports LANTAVIA.Entities
Imports CommonLibrary
Imports LANTAVIA.InterfacesWin
Imports LANTAVIA
Imports LANTAVIA.Interfaces.Printing

Partial Public Class clsTransportPricingCommon


    ''' <summary>
    ''' Works on typConsignment in place: it rewrites ExtraCharges, ExtraChargeLines,
    ''' ExtraChargeCalcDescription and ExtraChargesPricedOK. It returns True when the whole pass
    ''' completes, even if some charges failed to price. Those failures are reported through
    ''' ExtraChargesPricedOK = No and the description text, not through the return value. It returns
    ''' False only when an exception reaches the Catch. lstChargeableProduct is read only for codes
    ''' that set bolAppendExtraCharge. dicCubicConversionsPerLine and eOverallMethod are used only
    ''' for the TONNES weight total.
    ''' </summary>
    Public Shared Function GenerateAutomaticExtraCharges(ByRef typConsignment As cls_TMS_Consignment, _
                                                                typCalc As cls_TMSPricingCalculationVariables, _
                                                                typSenderReceiverDefaults As cls_SenderReceiverDefault, _
                                                                lstAssocPrcCodes As List(Of clsNewPricingCodeVariables), _
                                                                typFuelLevyCode As clsNewPricingCodeVariables, _
                                                                dicCubicConversionsPerLine As Dictionary(Of Long, Decimal), _
                                                                lstChargeableProduct As List(Of Long), eOverallMethod As enumConOverallPricingMethod, _
                                                                typConnection As IConnectionVars) As Boolean

        ' Passed to PopulateOversizeChargePricingCriteria for excess-dimension charges; any text
        ' left in it is appended to the description at the very end.
        Dim strScalesWeightEval As String = ""
        ' Row index into typConsignment.ExtraChargeLines, shared across all codes and the
        ' post-loop charges. The code treats a value of 0 or more as a found row and a negative
        ' value as no row.
        Dim intExtraCharge As Integer
        Dim bolChargeRequired As Boolean = False
        ' Quantity chosen per pricing code by the Select Case. The value -1 is a marker for codes
        ' whose existing line quantity is kept rather than replaced. 0 is searched as quantity 1
        ' but is still what gets written to unrequired lines.
        Dim decVariableValueFromSearch As Decimal

        Dim lngPricingItemFromTable As Long
        ' Set only for PER_KILOMETERS_EXT_CHARGE_4500 from the matched pricing item, and not reset
        ' between codes.
        Dim uomType As eUOMType
        Dim typExtCharge As cls_ExtraCharge ' Cache
        Dim bolAppendExtraCharge As Boolean
        Dim bolIsOversizeLineExtraCharge As Boolean

        ' Starts as failure so that an exception leaves False as the result.
        GenerateAutomaticExtraCharges = False
        Dim strFailErrorMessage As String = ""
        Try
            Dim bolContainsFreightType1 As Boolean = False
            Dim typSearch As cls_PricingSearch
            typSearch = New cls_PricingSearch
            ' All sender/receiver flag reads and the consignment-minimum flag write go through
            ' this Clone result rather than the parameter itself.
            Dim senderreceiverDefaults As cls_SenderReceiverDefault = typSenderReceiverDefaults.Clone
            ' Set when the consignment's own charge type is a warehouse delivery or collect code,
            ' which adds a branch charge line after the loop.
            Dim bolIsChargeTypeBranchCharge As Boolean = False

            'Check for line level freight type
            If CInt(Val(clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", 6, typConsignment.FreightTypeID, 10, False, False))) = 1 Then
                ' The consignment-level freight type wins; the per-line check runs only when it
                ' does not already yield 1.
                bolContainsFreightType1 = True
            Else
                For Each typLine In typConsignment.ConsignmentLines
                    If CInt(Val(clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", 6, typLine.FreightTypeID, 10, False, False))) = 1 Then
                        ' Any single line yielding 1 is enough, and the loop does not stop early,
                        ' so later lines cannot clear the flag.
                        bolContainsFreightType1 = True
                    End If
                Next
            End If

            'ChargeTypePricingCodeID was just set, we need to look at whether it's a "branch charge".
            If typConsignment._ChargeTypePricingCodeID > 0 Then
                ' Resolves the charge type code's internal enum so it can be compared against the
                ' two warehouse branch charge kinds.
                Dim prcCodeChargeType = clsPricingCode.GetPricingCodeInternalEnum(typConnection, typConsignment._ChargeTypePricingCodeID)
                If prcCodeChargeType = enumInternalPricingCode.WhseDeliveryCharge_3100 Or prcCodeChargeType = enumInternalPricingCode.WhseCollectCharge_3101 Then
                    bolIsChargeTypeBranchCharge = True
                End If
            End If

            ' The running extra charge total is reset before any charge is evaluated, so earlier
            ' runs do not accumulate.
            typConsignment.ExtraCharges = 0 'Zero out extra charges costs

            ' Each associated code is handled independently, but intExtraCharge, typSearch and
            ' uomType carry over between iterations.
            For Each prcCode As clsNewPricingCodeVariables In lstAssocPrcCodes

                ' Reset per code, because only ConsMinimum and EntrySurcharge turn on the
                ' per-product search and only Excess_Dimensions turns on oversize handling.
                bolAppendExtraCharge = False
                bolIsOversizeLineExtraCharge = False

                ' Each case sets whether a pricing search is needed (bolChargeRequired) and the
                ' quantity to search or store. Codes not listed fall to Case Else: quantity 1, no
                ' search.
                Select Case prcCode.eInternalPricingEnum

                    Case enumInternalPricingCode.Fixed_100
                        bolChargeRequired = False

                    Case enumInternalPricingCode.FuelLevy_1019, enumInternalPricingCode.ConReweigh_1022
                        bolChargeRequired = True
                        ' Fuel levy and reweigh are always searched with a quantity of 1 when they
                        ' appear in the list.
                        decVariableValueFromSearch = 1

                    Case enumInternalPricingCode.ConQuantityCharge_1023
                        bolChargeRequired = False
                        decVariableValueFromSearch = 1

                    Case enumInternalPricingCode.ConOutfoldCharge_3000, enumInternalPricingCode.CasingCharge_3002
                        bolChargeRequired = True
                        decVariableValueFromSearch = 1

                    Case enumInternalPricingCode.ConSaveCharge_3001, enumInternalPricingCode.ConStorageCharge_3003
                        bolChargeRequired = False
                        ' -1 marks save and storage charges: when not searched, the existing line
                        ' keeps its quantity, or gets 1 if it was 0.
                        decVariableValueFromSearch = -1

                    Case enumInternalPricingCode.PopulateFromRepeating_3004
                        bolChargeRequired = False
                        decVariableValueFromSearch = 1

                    Case enumInternalPricingCode.WhseDeliveryCharge_3100
                        ' No quantity is assigned here, so the value left by the previous code in
                        ' the loop is what an existing line receives.
                        bolChargeRequired = False 'False by default. 06/07/2017


                    Case enumInternalPricingCode.WhseCollectCharge_3101
                        bolChargeRequired = True
                        decVariableValueFromSearch = 1

                    Case enumInternalPricingCode.Book_In_Charge_1060
                        ' Charged with quantity 1 only when the consignment's book-in flag is Yes.
                        If typConsignment.BookInFlag = YesNoType.Yes Then 'Not being set in save process. 15/07/17
                            decVariableValueFromSearch = 1
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.Oversize_Charge_1061
                        If typConsignment.IsOversizeLoad = YesNoType.Yes Then
                            bolChargeRequired = True
                            decVariableValueFromSearch = 1
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.EPODCharge_1001
                        bolChargeRequired = False

                    Case enumInternalPricingCode.OverHeight_2000
                        bolChargeRequired = False

                    Case enumInternalPricingCode.FreightType_1050
                        ' Depends on the freight type scan above: any freight type yielding 1
                        ' makes this charge searchable with quantity 1.
                        If Not bolContainsFreightType1 Then
                            bolChargeRequired = False
                            decVariableValueFromSearch = 0
                        Else
                            bolChargeRequired = True
                            decVariableValueFromSearch = 1
                        End If

                    Case enumInternalPricingCode.Dayrate_1017
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False


                    Case enumInternalPricingCode.HandUnload_1007
                        decVariableValueFromSearch = 0

                        ' An explicit consignment hand-unload flag forces the charge. Otherwise
                        ' the sender/receiver "do not apply" flag overrides "apply". With neither
                        ' flag set, no charge is searched.
                        If typConsignment.IsHandUnload = YesNoType.Yes Then
                            bolChargeRequired = True
                        Else
                            If senderreceiverDefaults.DoNotApplyHandUnloadFlag = YesNoType.Yes Then
                                bolChargeRequired = False
                            Else
                                'Charge required when sender / receiver default is set to 'true' - else not.
                                bolChargeRequired = (senderreceiverDefaults.ApplyHandUnloadFlag = YesNoType.Yes)
                            End If

                        End If

                    Case enumInternalPricingCode.FreightProdOrTypeCharge_1003, enumInternalPricingCode.PriceEntryByCost_1004
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False

                    Case enumInternalPricingCode.DriverDelTime_1006
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.OverweightWarning_1008
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False

                    Case enumInternalPricingCode.GMLoadDescCharge_1016
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False

                    Case enumInternalPricingCode.Collection_1009
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False
                    Case enumInternalPricingCode.ConsMinimum_1002, enumInternalPricingCode.CreditConsMinimum_1100
                        ' The credit variant applies only to consolidated children and the plain
                        ' minimum only to non-children. For example, a non-child consignment with
                        ' CreditConsMinimum_1100 in the list gives isApplicable = False.
                        Dim isApplicable As Boolean = (typConsignment.IsConsolidatedChild = YesNoType.Yes And prcCode.eInternalPricingEnum = enumInternalPricingCode.CreditConsMinimum_1100) Or _
                                                        (typConsignment.IsConsolidatedChild = YesNoType.No And prcCode.eInternalPricingEnum = enumInternalPricingCode.ConsMinimum_1002)

                        decVariableValueFromSearch = 0

                        ' Clearing this on the local defaults stops the post-loop block from
                        ' adding a second consignment minimum once the list itself carried a
                        ' minimum code.
                        senderreceiverDefaults.ApplyConMinimumFlag = YesNoType.No

                        ' The sender/receiver "do not apply" flag blocks the minimum even when
                        ' isApplicable is True.
                        If senderreceiverDefaults.DoNotApplyConMinimumFlag = YesNoType.Yes Then 'Autorise exceptions
                            bolChargeRequired = False
                        Else
                            bolChargeRequired = isApplicable
                        End If


                        ' The per-product search runs only when there are chargeable products and
                        ' the code has a ChargeableProduct pricing table to vary.
                        If bolChargeRequired AndAlso _
                            lstChargeableProduct IsNot Nothing AndAlso _
                            lstChargeableProduct.Count > 0 AndAlso _
                            prcCode.Contains(enumPricingTableType.ChargeableProduct) Then 'No search arround this pricing table.  

                            bolAppendExtraCharge = True

                        End If

                    Case enumInternalPricingCode.FastTrackCharge_1018
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False

                    Case enumInternalPricingCode.WaitAndLoadCharge_1010
                        decVariableValueFromSearch = 1
                        bolChargeRequired = True

                    Case enumInternalPricingCode.NoDelCharge_1011
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.NightTransportCharge_1012
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False

                    Case enumInternalPricingCode.TailLift_1013
                        decVariableValueFromSearch = 1
                        'Apply if the consignment is set to TRUE. 11/05/2015
                        If typConsignment.IsTailLift = YesNoType.Yes Then
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.TailLiftDeliveryCharge_1120
                        decVariableValueFromSearch = 1
                        If typConsignment.IsTailLiftDelivery = YesNoType.Yes Then
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.TailLiftPickupCharge_1121
                        decVariableValueFromSearch = 1
                        If typConsignment.IsTailLiftPickup = YesNoType.Yes Then
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If


                    Case enumInternalPricingCode.SideLoadPickupCharge_1123
                        decVariableValueFromSearch = 1
                        If typConsignment.IsSideLoadPickup = YesNoType.Yes Then
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.SideLoadDeliveryCharge_1122
                        decVariableValueFromSearch = 1
                        If typConsignment.IsSideLoadDelivery = YesNoType.Yes Then
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.DoNotVary_1014
                        decVariableValueFromSearch = 0
                        bolChargeRequired = False

                    Case enumInternalPricingCode.OncostRate_1015
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.Recharge_2002 'Rates (invoice charging)
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.Supplementary_2003
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.SupplementaryAfterMargin_2004
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.RemoteAreaDelivery_1005, enumInternalPricingCode.AdditionalPostcode_1070
                        decVariableValueFromSearch = 0
                        bolChargeRequired = True

                    Case enumInternalPricingCode.EntrySurcharge_1000 '08/11/2017
                        'Condition added 13/11/2017.
                        If typCalc.CanApplyBasicExtraCharge(typConnection) Then
                            ' The search quantity depends on the basic charge method. For example,
                            ' UseNumberOfWeightBasedLines_3 with 3 weight-based lines searches
                            ' with quantity 3. A method not listed here keeps the previous code's
                            ' value.
                            Select Case typCalc.eBasicChargeMethod
                                Case enumWeightBasicChargeMethod.None_1
                                    decVariableValueFromSearch = 1
                                Case enumWeightBasicChargeMethod.UseNumberOfWeightBasedLines_3
                                    decVariableValueFromSearch = typCalc.lstWeightBasedLines.Count
                                Case enumWeightBasicChargeMethod.Use_Num_Weight_Based_Products_2
                                    decVariableValueFromSearch = typCalc.lstWeightBasedProducts.Count
                            End Select
                            bolChargeRequired = True
                            ' Sends EntrySurcharge through the per-product loop as well, so
                            ' lstChargeableProduct is enumerated for it.
                            bolAppendExtraCharge = True 'To allow for search without Collect/Deliver criteria
                        Else
                            decVariableValueFromSearch = 0
                            bolChargeRequired = False

                        End If

                    Case enumInternalPricingCode.InsuranceCharge_1062
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False 'Ignore for now.

                    Case enumInternalPricingCode.CustomsClearance_1063
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False 'Ignore for now.

                    Case enumInternalPricingCode.MXTruckCharge_1064
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False 'Ignore for now.


                    Case enumInternalPricingCode.FUEL_ADDITIONAL_CHARGE_4520
                        decVariableValueFromSearch = 1
                        bolChargeRequired = True ' 10/10/2018
                    Case enumInternalPricingCode.DELIVERY_DISTANCE_MILES_4530
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                    Case enumInternalPricingCode.PER_KILOMETERS_EXT_CHARGE_4500, enumInternalPricingCode.PER_MILES_CHARGE_4510
                        decVariableValueFromSearch = 1
                        bolChargeRequired = True    ' 18/03/2019

                    Case enumInternalPricingCode.PalletsBilled_3103
                        ' Looks up the active extra charge tied to this pricing code through the
                        ' cache filter string, to find the consignment line for it.
                        typExtCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & prcCode.prmPricingCode.ID & " AND Active = 1", typConnection)

                        If typExtCharge IsNot Nothing AndAlso typExtCharge.ID > 0 Then
                            ' Matches the line by charge ID and pricing code. When no active extra
                            ' charge exists, -1 is passed so the match rests on the code.
                            intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typExtCharge.ID, prcCode.prmPricingCode.Code, typConnection)
                        Else
                            intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, -1, prcCode.prmPricingCode.Code, typConnection)
                        End If

                        If intExtraCharge >= 0 Then
                            ' The billed pallet quantity comes from the line already on the
                            ' consignment; without such a line the charge is not searched at all.
                            decVariableValueFromSearch = typConsignment.ExtraChargeLines(intExtraCharge).Quantity
                            bolChargeRequired = True
                        Else
                            bolChargeRequired = False
                        End If

                    Case enumInternalPricingCode.Excess_Dimensions_Charge_1119
                        If typConsignment.DimensionsExceededFlag = YesNoType.Yes Then
                            decVariableValueFromSearch = 1
                            bolChargeRequired = True
                            ' Marks the oversize path: this charge is attached even when its
                            ' search fails, and its line stays required.
                            bolIsOversizeLineExtraCharge = True
                        Else
                            decVariableValueFromSearch = 0
                            bolChargeRequired = False
                        End If

                    Case Else
                        decVariableValueFromSearch = 1
                        bolChargeRequired = False

                End Select

                ' A zero-cost consignment suppresses every search. Unrequired lines of such a
                ' consignment then get quantity 1 in the branch below, unless a -1 marker applies
                ' first.
                If typConsignment.ZeroCostConsignment = YesNoType.Yes Then bolChargeRequired = False

                If bolChargeRequired Then

                    ' A fresh search object is built from the consignment for each required code,
                    ' replacing the one used by the previous code.
                    typSearch = prcCode.AssignValuesToPricingCode(typConsignment, 0)
                    prcCode.SetPricingTableSearchSetting()

                    ' With automatic charge items, the RatingItem table is excluded from matching
                    ' so the search does not depend on the item.
                    If typCalc.AutoPricingChargeItem AndAlso prcCode.Contains(enumPricingTableType.RatingItem) Then
                        prcCode.SetPricingTableSearchSetting(enumPricingTableType.RatingItem, EnumSearchSettings.IgnoreSearch)
                    End If

                    'Only set to user input for for Extra Charges that aren't defaulted.

                    If decVariableValueFromSearch <> 0 Then
                        ' A quantity of 0 would price nothing, so it is searched as 1. For
                        ' example, RemoteAreaDelivery_1005 sets 0 and searches with 1.
                        typSearch.SearchQuantity = decVariableValueFromSearch
                    Else
                        typSearch.SearchQuantity = 1
                    End If


                    If prcCode.eInternalPricingEnum = enumInternalPricingCode.Excess_Dimensions_Charge_1119 Then
                        ' Adds the dimension-based criteria to the search for excess-dimension
                        ' charges and may leave scale weight text in strScalesWeightEval.
                        PopulateOversizeChargePricingCriteria(prcCode, typSearch, typConsignment, typConnection, strScalesWeightEval)
                    End If

                    If bolAppendExtraCharge Then

                        'Because this extra charge is greedy (it collects the values setup across all related pricing items (products) and assigns them to the provided pricing criteria, 
                        'those the matched products all tie back to the higher-level consignment pricing method, three circumstances must be tested before this pricing method 
                        'is generated internally (just the way it does - not via product based criteria):

                        'Evaluate the codes separetely. Prefer intended pricing result over the greedy result.
                        'If the product set generates a greater price than the non-product item set, use that generated amount over the non-product value.

                        Dim dblMaxApplicableProductAmount As Double = 0
                        Dim idLclPrdMaxApplicable As Long = 0

                        ' Each product is searched in turn and the one with the highest positive
                        ' FixedValue is kept. For example, products 11 and 12 returning 5.00 and
                        ' 8.00 leave product 12 selected.
                        For Each idLclPrdID In lstChargeableProduct

                            'We need to match that consignment pricing generated only the product pricing codes that returned the greatest value
                            'Leaving partial product lines in the results effects pricing calcs.

                            prcCode.SetPricingTableID(enumPricingTableType.ChargeableProduct, idLclPrdID)
                            prcCode.AssignToPricingSearch(typSearch)

                            If prcCode.SearchPricingValues(typSearch, True, False, False) = TrueFalseErrorType.True AndAlso typSearch.FixedValue > dblMaxApplicableProductAmount Then
                                dblMaxApplicableProductAmount = typSearch.FixedValue
                                idLclPrdMaxApplicable = idLclPrdID
                            End If

                        Next 'Next field to store captured values in

                        ' When no product gave a positive fixed value, the ChargeableProduct table
                        ' ID stays at the last product set inside the loop.
                        If idLclPrdMaxApplicable > 0 Then
                            'set the ID on the search to the item that generated the highest fixed value.
                            'Leave the search variable values alone.
                            prcCode.SetPricingTableID(enumPricingTableType.ChargeableProduct, idLclPrdMaxApplicable)

                        End If

                    End If

                    ' The code's criteria, including any product chosen above, are pushed back
                    ' into the search before the main search runs.
                    prcCode.AssignToPricingSearch(typSearch)
                    prcCode.SetPricingTableSearchSetting()

                    ' The result has three states. True prices the charge, False triggers the
                    ' retry, and an error state skips the retry and goes straight to the failure
                    ' branch.
                    Dim eSearchResult As TrueFalseErrorType = prcCode.SearchPricingValues(typSearch, True, False, False)


                    ' Only a plain no-match triggers the line-based retry; an error result is not
                    ' retried.
                    If eSearchResult = TrueFalseErrorType.False Then
                        'No match found, look at the pricing table for a charge

                        'Item below was added to address pricing issue - 28/06/2021

                        'Bucket Search, Backup Search, & Line Search:
                        eSearchResult = RetrySearchIfConsignmentLineBased(typConnection, typSearch, prcCode, typConsignment)

                    End If

                    If eSearchResult = TrueFalseErrorType.True Then 'Search via code

                        ' Only the per-kilometre charge changes its quantity after a match, and it
                        ' does so by the unit of measure of its pricing item.
                        If prcCode.eInternalPricingEnum = enumInternalPricingCode.PER_KILOMETERS_EXT_CHARGE_4500 Then

                            ' The UOM is refreshed only when automatic charge items are on and a
                            ' RatingItem table was matched. Otherwise uomType keeps whatever an
                            ' earlier code set.
                            If typCalc.AutoPricingChargeItem AndAlso prcCode.GetMatchedTableID(enumPricingTableType.RatingItem, typSearch, lngPricingItemFromTable) Then

                                Dim lngFoundItemID As Long = Val(clsParamVar.GetValue(typConnection, "PRICING_ITEM", 6, lngPricingItemFromTable, 4, False, False))

                                'Must reset UOMTYPE because the UOM type was set when we ran the actual pricing.
                                'GetExtraChargeUnitOfMeasureFromPrcItem allows for setting the charge UOM from the pricing item.
                                'Alternative option is asking a question in the Extra Charge form to give the user a chance to name their charge unit of measure.
                                'We could set the built-in pricing item with pallets and then load consignment with singles and run this UOM type to test the extra charge code.
                                uomType = CType(Val(clsParamVar.GetValue(typConnection, "UOM_TYPE", 6, lngFoundItemID, 4, False, False)), eUOMType)
                            End If

                            typSearch.VariableValue = typSearch.VariableValue
                            ' Case and pallet UOMs leave the searched quantity as is. Tonnes and
                            ' cubic replace it with consignment totals.
                            Select Case uomType
                                Case eUOMType.CASE_SINGLE, eUOMType.PALLET_SINGLE, eUOMType.MIXED_Pallet_And_Cases  'These should be line based only. Consignment objects are all line based. 9/26/2022

                                Case eUOMType.TONNES
                                    ' Starts from total weight. A delivery-distance code in the
                                    ' list can raise it: with weight 2.5, a matched variable value
                                    ' of 0.3 and total cubic 10, the quantity becomes 0.3 × 10 =
                                    ' 3.
                                    typSearch.SearchQuantity = typConsignment.GetTotalWeight(dicCubicConversionsPerLine, eOverallMethod, -1)

                                    'W-10379 - If a line UOM is M3 we need to multiply quantity with line cubic else it will multiply with total Cubic then it doubles up
                                    Dim typPrcCode As clsNewPricingCodeVariables = lstAssocPrcCodes.Where(Function(x) x.eInternalPricingEnum = enumInternalPricingCode.DELIVERY_DISTANCE_MILES_4530).FirstOrDefault
                                    If typPrcCode IsNot Nothing Then
                                        Dim typPrcCodeSearch As cls_PricingSearch = typPrcCode.AssignValuesToPricingCode(typConsignment, 0)
                                        If typPrcCode.SearchPricingValues(typPrcCodeSearch, True, True, False) = TrueFalseErrorType.True Then
                                            Dim decQuantity As Decimal = typPrcCodeSearch.VariableValue * typConsignment.GetTotalCubic(-1)
                                            ' The larger of weight and distance-based cubic is
                                            ' kept, so the second measure never lowers the
                                            ' quantity.
                                            If decQuantity > typSearch.SearchQuantity Then
                                                typSearch.SearchQuantity = decQuantity
                                            End If
                                        End If
                                    End If

                                    ' The line is stored with the repriced quantity rather than
                                    ' the original 1, and the search state is cloned into
                                    ' LastPricingSearch.
                                    decVariableValueFromSearch = typSearch.SearchQuantity
                                    typSearch.SearchChangedQty()
                                    prcCode.LastPricingSearch = typSearch.Clone

                                ' As with TONNES, decVariableValueFromSearch is updated here, so
                                ' the line is added with the quantity that was priced.
                                Case eUOMType.M3
                                    ' Quantity becomes total consignment cubic; the -1 argument is
                                    ' passed the same way as for the weight total.
                                    typSearch.SearchQuantity = typConsignment.GetTotalCubic(-1)
                                    decVariableValueFromSearch = typSearch.SearchQuantity
                                    typSearch.SearchChangedQty()
                                    prcCode.LastPricingSearch = typSearch.Clone

                            End Select

                        End If

                        ' On success, the row index is then used to mark the line required and
                        ' priced OK with no failure message.
                        If EnsureExtraChargeAdded(typConnection, typConsignment, prcCode, typSearch, decVariableValueFromSearch, intExtraCharge, False) Then
                            If intExtraCharge >= 0 Then
                                typConsignment.ExtraChargeLines(intExtraCharge)._ChargeRequired = True
                                typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.Yes
                                typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = String.Empty
                            End If
                        Else
                            ' Failures accumulate here because the description is cleared after
                            ' the loop, so only this string carries the message into the final
                            ' description.
                            If strFailErrorMessage <> "" Then strFailErrorMessage = strFailErrorMessage & vbNewLine
                            strFailErrorMessage = strFailErrorMessage & String.Format("* Unable to attach Extra Charge for Pricing Code '{0}'.  Ensure an Extra Charge -> Pricing Code link is established.", prcCode.DescribePricingCode)
                            typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("* Unable to attach Extra Charge for Pricing Code '{0}'.  Ensure an Extra Charge -> Pricing Code link is established.", prcCode.DescribePricingCode))
                            typConsignment.ExtraChargesPricedOK = YesNoType.No
                        End If
                    Else

                        ' From here on a failed search, whether no match after retry or an error,
                        ' marks the existing line rather than removing it.
                        clsCommonFunctions.DebugWriteline(prcCode.DescribePricingCode & " failed search.")

                        'Removed Dependence on Override.
                        'Address issues in extra charges where 0.00 cost is applied and values appear to be correct (such as cubic and weight based charges) - 20/06/2022

                        typExtCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & prcCode.prmPricingCode.ID & " AND Active = 1", typConnection)

                        If bolIsOversizeLineExtraCharge Then
                            ' Oversize charges are attached even after a failed search, so the
                            ' consignment still shows the charge line.
                            EnsureExtraChargeAdded(typConnection, typConsignment, prcCode, typSearch, decVariableValueFromSearch, intExtraCharge, False)
                        End If

                        If typExtCharge IsNot Nothing AndAlso typExtCharge.ID > 0 Then
                            intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typExtCharge.ID, prcCode.prmPricingCode.Code, typConnection)
                        Else
                            intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, -1, prcCode.prmPricingCode.Code, typConnection)
                        End If

                        ' When the row is found, it is marked as failed unless it is overridden.
                        ' When no row exists, nothing is recorded for this code.
                        If intExtraCharge >= 0 Then 'The charge is evaluated and can't be removed. Just set to 0

                            If typConsignment.ExtraChargeLines(intExtraCharge).Override <> YesNoType.Yes Then
                                'Added 03/03/2015 
                                'Return pricing fail details:
                                typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.No

                                ' The explanation is built from LastPricingSearch, which the
                                ' TONNES and M3 paths replace with their repriced search.
                                typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = prcCode.ExplainSearchFailure(typConsignment, prcCode.LastPricingSearch)


                                typConsignment.ExtraChargeCalcDescription.AppendLine("The pricing search failed for extra charge " & typConsignment.ExtraChargeLines(intExtraCharge)._ChargeCode & " for " & typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg)
                                typConsignment.ExtraChargesPricedOK = YesNoType.No

                                ' Keeps the oversize line through the later required-only filter;
                                ' it then gets Rate 0 as an unpriced line.
                                If bolIsOversizeLineExtraCharge Then typConsignment.ExtraChargeLines(intExtraCharge)._ChargeRequired = True

                            End If
                        End If

                    End If


                Else 'No charge required

                    ' When the charge is not searched, any existing line for it is still found so
                    ' its quantity and fuel levy flag stay consistent.
                    Dim typShellExtraCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & prcCode.prmPricingCode.ID & " AND Active = 1", typConnection) 'Cache

                    If typShellExtraCharge IsNot Nothing AndAlso typShellExtraCharge.ID > 0 Then
                        intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typShellExtraCharge.ID, prcCode.prmPricingCode.Code, typConnection)
                    Else
                        intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, -1, prcCode.prmPricingCode.Code, typConnection)
                    End If

                    If intExtraCharge >= 0 Then
                        ' These lines count as priced. _ChargeRequired is not set here, so they
                        ' survive the later filter only if already flagged or overridden.
                        typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.Yes
                        typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = ""

                        ' Quantity rules, in order: a -1 marker keeps an existing positive
                        ' quantity or turns 0 into 1. A zero-cost consignment gets 1. Otherwise a
                        ' non-overridden line takes the chosen quantity.
                        If decVariableValueFromSearch = -1 And typConsignment.ExtraChargeLines(intExtraCharge).Quantity = 0 Then
                            typConsignment.ExtraChargeLines(intExtraCharge).Quantity = 1
                        ElseIf decVariableValueFromSearch = -1 And typConsignment.ExtraChargeLines(intExtraCharge).Quantity > 0 Then
                            typConsignment.ExtraChargeLines(intExtraCharge).Quantity = typConsignment.ExtraChargeLines(intExtraCharge).Quantity
                        ElseIf typConsignment.ZeroCostConsignment = YesNoType.Yes Then
                            typConsignment.ExtraChargeLines(intExtraCharge).Quantity = 1 'zero charge
                        Else
                            If typConsignment.ExtraChargeLines(intExtraCharge).Override = YesNoType.No Then
                                typConsignment.ExtraChargeLines(intExtraCharge).Quantity = decVariableValueFromSearch
                            End If
                        End If

                        If typShellExtraCharge IsNot Nothing AndAlso typShellExtraCharge.ID > 0 Then
                            ' Copies the extra charge's fuel levy setting onto the line so later
                            ' fuel levy pricing treats it the same way.
                            typConsignment.ExtraChargeLines(intExtraCharge)._ApplyFuelLevy = typShellExtraCharge.ApplyFuelLevy  'Pass through the apply fuel level bit (1 or 0)
                        End If
                    End If
                End If

            Next 'Extra charges to evaluate.

            '18/02/17 - If the code has been added to the consignment, search on it using the extra charge totals being used by the extra charge VBScripts
            If typFuelLevyCode IsNot Nothing Then
                ' Runs after the loop, so every line added or marked above already exists when the
                ' fuel levy is searched.
                typSearch = typFuelLevyCode.AssignValuesToPricingCode(typConsignment, 0)
                typFuelLevyCode.AssignToPricingSearch(typSearch)
                typSearch.SearchQuantity = 1

                If typFuelLevyCode.SearchPricingValues(typSearch, True, True, False) = TrueFalseErrorType.True Then

                    ' Unlike the loop, a failed fuel levy search leaves no failure text and does
                    ' not clear ExtraChargesPricedOK.
                    EnsureExtraChargeAdded(typConnection, typConsignment, typFuelLevyCode, typSearch, typSearch.SearchQuantity, intExtraCharge, False)

                    If intExtraCharge >= 0 Then
                        typConsignment.ExtraChargeLines(intExtraCharge)._ChargeRequired = True
                        typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.Yes
                        typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = String.Empty
                    End If
                End If
            End If

            ' Reached only when the list had no ConsMinimum or CreditConsMinimum code, since those
            ' cases clear this flag on the local defaults.
            If senderreceiverDefaults.ApplyConMinimumFlag = YesNoType.Yes Then

                'Append Consignment Minimum charge in some capacity since sender/receiver charge has been set to 'add'.

                Dim typConExtraCharge As clsNewPricingCodeVariables

                If typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                    ' The credit variant is chosen for consolidated children, matching the rule
                    ' used inside the loop.
                    typConExtraCharge = New clsNewPricingCodeVariables(enumInternalPricingCode.CreditConsMinimum_1100, typConnection.chlHandler, typConnection.prmParameters)
                Else
                    typConExtraCharge = New clsNewPricingCodeVariables(enumInternalPricingCode.ConsMinimum_1002, typConnection.chlHandler, typConnection.prmParameters)
                End If

                ' typSearch still holds the state of the last search made. Its quantity, variable
                ' and fixed values are reset so this line is added with quantity 1 and no
                ' carried-over price.
                typSearch.SearchQuantity = 1
                typSearch.VariableValue = 0
                typSearch.FixedValue = 0

                EnsureExtraChargeAdded(typConnection, typConsignment, typConExtraCharge, typSearch, typSearch.SearchQuantity, intExtraCharge, False)

                If intExtraCharge >= 0 Then
                    typConsignment.ExtraChargeLines(intExtraCharge)._ChargeRequired = True
                    typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.Yes
                    typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = String.Empty
                End If

            End If

            ' Unlike the minimum, this flag is not cleared in the loop, so it applies whether or
            ' not HandUnload_1007 was among the associated codes.
            If senderreceiverDefaults.ApplyHandUnloadFlag = YesNoType.Yes Then

                'Append Hand Unload charge in some capacity since sender/receiver charge has been set to 'add'.

                Dim typHUExtraCharge As clsNewPricingCodeVariables

                ' A new pricing code object is built for hand unload instead of reusing one from
                ' the list.
                typHUExtraCharge = New clsNewPricingCodeVariables(enumInternalPricingCode.HandUnload_1007, typConnection.chlHandler, typConnection.prmParameters)
                typSearch.SearchQuantity = 1
                typSearch.VariableValue = 0
                typSearch.FixedValue = 0

                EnsureExtraChargeAdded(typConnection, typConsignment, typHUExtraCharge, typSearch, typSearch.SearchQuantity, intExtraCharge, False)

                If intExtraCharge >= 0 Then
                    typConsignment.ExtraChargeLines(intExtraCharge)._ChargeRequired = True
                    typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.Yes
                    typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = String.Empty
                End If

            End If

            If bolIsChargeTypeBranchCharge Then

                ' The branch charge code is the consignment's own charge type code, which was
                ' found to be a warehouse delivery or collect charge.
                Dim typBranchCharge As New clsNewPricingCodeVariables(typConsignment._ChargeTypePricingCodeID, typConnection.chlHandler, typConnection.prmParameters)

                typSearch.SearchQuantity = 1
                typSearch.VariableValue = 0
                typSearch.FixedValue = 0

                EnsureExtraChargeAdded(typConnection, typConsignment, typBranchCharge, typSearch, typSearch.SearchQuantity, intExtraCharge, False)

                If intExtraCharge >= 0 Then
                    typConsignment.ExtraChargeLines(intExtraCharge)._ChargeRequired = True
                    typConsignment.ExtraChargeLines(intExtraCharge)._PricedOK = YesNoType.Yes
                    typConsignment.ExtraChargeLines(intExtraCharge)._PricingFailMsg = String.Empty
                End If

            End If

            ' Lines with no charge ID are dropped before the required and priced-OK checks run.
            typConsignment.ExtraChargeLines = (From itm In typConsignment.ExtraChargeLines Where itm.ChargeID > 0).ToArray


            'Auto cost line codes (as cost lines) 23/11/2017. Moved from pricing process
            For i = 0 To typConsignment.ExtraChargeLines.Length - 1 Step 1
                ' Overridden lines are always kept. The next statement then drops every line not
                ' flagged as required.
                If typConsignment.ExtraChargeLines(i).Override = YesNoType.Yes Then typConsignment.ExtraChargeLines(i)._ChargeRequired = True
            Next


            'Return the charge as required (including overrides) 
            typConsignment.ExtraChargeLines = (From itm In typConsignment.ExtraChargeLines Where itm._ChargeRequired).ToArray

            ' Messages appended during the loop are discarded here. The description is rebuilt
            ' from the remaining lines, strFailErrorMessage and the scale weight text.
            typConsignment.ExtraChargeCalcDescription.Clear()

            ' Overridden lines never count as failures. For example, one unpriced overridden line
            ' and two priced lines still give ExtraChargesPricedOK = Yes.
            If (From itm In typConsignment.ExtraChargeLines Where itm._PricedOK <> YesNoType.Yes And itm.Override <> YesNoType.Yes).Count = 0 Then
                typConsignment.ExtraChargesPricedOK = YesNoType.Yes
            Else
                ' Each unpriced, non-overridden line is reported with its failure message when it
                ' has one, and its rate is set to 0.
                For Each extCharge In (From itm In typConsignment.ExtraChargeLines Where itm._PricedOK <> YesNoType.Yes And itm.Override <> YesNoType.Yes)
                    If extCharge._PricingFailMsg <> String.Empty Then
                        typConsignment.ExtraChargeCalcDescription.AppendLine("The pricing search failed for extra charge " & extCharge._ChargeCode & " for " & extCharge._PricingFailMsg)
                    Else
                        typConsignment.ExtraChargeCalcDescription.AppendLine("The pricing search failed for extra charge " & extCharge._ChargeCode)
                    End If

                    typConsignment.ExtraChargesPricedOK = YesNoType.No
                    extCharge.Rate = 0
                Next
            End If

            ' Attach failures from the loop are reported after the per-line messages and force
            ' ExtraChargesPricedOK to No.
            If strFailErrorMessage <> "" Then

                typConsignment.ExtraChargeCalcDescription.AppendLine(strFailErrorMessage)
                typConsignment.ExtraChargesPricedOK = YesNoType.No

            End If


            ' Scale weight text from the oversize criteria step is appended last.
            If strScalesWeightEval <> "" Then
                typConsignment.ExtraChargeCalcDescription.AppendLine(strScalesWeightEval)
            End If

            '18/02/17 - The totals must be left alone - The extra charge VBScripts that do the pricing totals consignment pricing 

            GenerateAutomaticExtraCharges = True

        Catch ex As Exception
            ' The error is reported through the connection's handler with this method's name, and
            ' the function returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbOKOnly + vbCritical)
            GenerateAutomaticExtraCharges = False

        End Try

    End Function

End Class
