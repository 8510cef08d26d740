Imports LANTAVIA
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces

Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    Private Sub ApportionConsolidatedConsignmentPricing(ByRef typConsignment As cls_TMS_Consignment, ByVal typOrigConsignment As cls_TMS_Consignment)
        Try

            'Determine the total of the consignment
            Dim decTotal As Decimal
            Dim glConLineNumber As New List(Of cls_TMS_ConsignmentLine)
            Dim decTotalApportioned As Decimal
            Dim typFuelLevyEC As cls_TMS_ConsignmentExtraCharges = Nothing
            Dim glFuelLevyEC As New List(Of cls_TMS_ConsignmentExtraCharges)
            Dim lFuelLevyConLine As Long
            Dim sPercentage As String
            Dim dictECApportion As New Dictionary(Of Long, List(Of cls_TMS_ConsignmentExtraCharges))
            Dim lstCharges As List(Of cls_TMS_ConsignmentExtraCharges)

            For Each typConLine In typConsignment.ConsolidatedConsignments
                glConLineNumber.Clear()
                If (lFuelLevyConLine = 0 Or typConLine.ID < lFuelLevyConLine) And typConLine.PickupDepotID = typConsignment.PickupDepotID _
                        Then lFuelLevyConLine = typConLine.ID 'Used to put all non-fuel levy charges on the first label
                For Each typLine In typConsignment.ConsignmentLines
                    If typLine.ConsignmentID = typConLine.ID Then
                        glConLineNumber.Add(typLine)
                        ' decTotal adds lines from every child, including children from other
                        ' pickup depots. Percentages and fuel levy shares are therefore
                        ' measured against the whole consolidated total, not just this depot's
                        ' children.
                        decTotal += typLine.LineTotal
                    End If
                Next
                ' Only same-depot children get their SubTotal, lines and charges rebuilt.
                ' Charges are then appended to an empty array.
                If typConLine.PickupDepotID = typConsignment.PickupDepotID Then
                    typConLine.SubTotal = glConLineNumber.Sum(Function(c) c.LineTotal)
                    typConLine.ConsignmentLines = glConLineNumber.ToArray
                    typConLine.ExtraChargeLines = {}
                End If
            Next

            For Each typEC In typConsignment.ExtraChargeLines
                ' Manually overridden charges go to the child whose ID matches ConsignmentID,
                ' whatever its depot, and are never apportioned.
                If typEC.Override = YesNoType.Yes Then
                    'Apply the manually added charge line to its associated child consignment
                    For Each typConLine In typConsignment.ConsolidatedConsignments
                        If typConLine.ID = typEC.ConsignmentID Then
                            ' ReDim Preserve grows the array by one slot, and the next line
                            ' fills the new last slot.
                            ReDim Preserve typConLine.ExtraChargeLines(typConLine.ExtraChargeLines.Length)
                            typConLine.ExtraChargeLines(typConLine.ExtraChargeLines.Length - 1) = typEC
                        End If
                    Next
                Else
                    For Each typConLine In typConsignment.ConsolidatedConsignments
                        ' Children from another pickup depot keep their existing lines and
                        ' charges. Only same-depot children were reset in the first loop.
                        If typConLine.PickupDepotID <> typConsignment.PickupDepotID Then
                            'We can't move charges that don't belong to this depot
                            Continue For
                        End If
                        If typEC._ChargeCode = "FL" Then
                            ' Decimal converts to Boolean, so a fuel levy with a zero total is
                            ' never copied onto any child.
                            If typEC.Total Then
                                ' Each child gets the fuel levy in proportion to its share of
                                ' all consolidated line totals, e.g. a 30.00 levy on a child
                                ' with 200 of 600 gives 30 × 200/600 = 10. The clone is
                                ' written to both Total and Rate, so the child line carries
                                ' its share as a flat amount.
                                Dim decApportioned As Decimal = gcmlFunction.RoundNumber(typEC.Total * CDec(typConLine.SubTotal / decTotal), -1) '-1 on the rounding
                                decTotalApportioned += decApportioned
                                typFuelLevyEC = typEC.Clone
                                typFuelLevyEC.Total = decApportioned
                                typFuelLevyEC.Rate = decApportioned
                                ReDim Preserve typConLine.ExtraChargeLines(typConLine.ExtraChargeLines.Length)
                                typConLine.ExtraChargeLines(typConLine.ExtraChargeLines.Length - 1) = typFuelLevyEC
                            End If
                        ElseIf typConLine.ID = lFuelLevyConLine Then
                            typFuelLevyEC = typEC.Clone
                            ReDim Preserve typConLine.ExtraChargeLines(typConLine.ExtraChargeLines.Length)
                            typConLine.ExtraChargeLines(typConLine.ExtraChargeLines.Length - 1) = typFuelLevyEC
                        Else
                            'Build list to remove
                            For Each typECLine In typConLine.ExtraChargeLines
                                ' Collects charges with the same ChargeID already attached to
                                ' a non-first child, so the charge is not duplicated there.
                                ' Removal waits until every charge has been distributed.
                                If typECLine.ChargeID = typEC.ChargeID Then
                                    If dictECApportion.ContainsKey(typConLine.ID) = False Then
                                        dictECApportion.Add(typConLine.ID, New List(Of cls_TMS_ConsignmentExtraCharges))
                                    End If
                                    lstCharges = dictECApportion(typConLine.ID)
                                    lstCharges.Add(typECLine)
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            'Loop through the dictionary and remove the charges
            For Each lConsignmentID In dictECApportion.Keys
                For Each typConLine In typConsignment.ConsolidatedConsignments
                    If typConLine.ID = lConsignmentID Then
                        Dim glNewECLines = typConLine.ExtraChargeLines.ToList
                        For Each typECRemove In dictECApportion(lConsignmentID)
                            ' Each collected item removes one matching entry from the copied
                            ' list. The array is then replaced as a whole.
                            glNewECLines.Remove(typECRemove)
                        Next
                        typConLine.ExtraChargeLines = glNewECLines.ToArray
                    End If
                Next
            Next

            'Add all the labels to the Assoc Results
            For Each typCon In typConsignment.ConsolidatedConsignments
                If typCon.PickupDepotID = typConsignment.PickupDepotID Then
                    ' A zero consolidated total shows the percentage as 0 rather than
                    ' dividing. For example, 200 of 600 formats from 33.33.
                    If decTotal Then
                        sPercentage = _typConnection.mlpProcessor.FormatNumber(CDec(typCon.SubTotal / decTotal) * 100, "Percentage")
                    Else
                        sPercentage = 0
                    End If
                    ' ExtraCharges must be re-summed from the child's own charge lines before
                    ' SetConsignmentRoundedTotals, because tax is calculated on SubTotal +
                    ' ExtraCharges.
                    typCon.ExtraCharges = typCon.ExtraChargeLines.Sum(Function(c) c.Total)
                    ' The child's description is replaced: its percentage line comes first,
                    ' then the parent's full description.
                    typCon.ConsignmentCalcDescription.Clear()
                    typCon.ConsignmentCalcDescription.AppendLine(_typConnection.chlHandler.GetMLMessage("clsTransportPricing_GeneralFreight_5", {sPercentage}))
                    typCon.ConsignmentCalcDescription.Append(typConsignment.ConsignmentCalcDescription)
                    SetConsignmentRoundedTotals(typCon)
                    ' Status is copied from the parent only when both child and parent are at
                    ' or below WaitingToBeCharged. This depends on the enum's ordering, and a
                    ' child already past that stage keeps its own status.
                    If clsParamVar.GetEnum(_typConnection, "CONSIGN_FIN_STATUS", typCon.FinancialStatusID) <= eConsignFinStatus.Ready Then
                        If clsParamVar.GetEnum(_typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID) <= eConsignFinStatus.Ready Then
                            typCon.FinancialStatusID = typConsignment.FinancialStatusID
                        End If
                    End If
                End If
            Next

            ' The caller's ByRef variable is pointed back at typOrigConsignment after the
            ' children have been updated.
            typConsignment = typOrigConsignment
        Catch ex As Exception
            ' Errors are reported but not rethrown, so children updated before the failure
            ' keep their changes.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Sub

    '''<summary>
    '''Sets Helper Values For New Pricing Logic.
    '''</summary>
    Private Sub SetExtraChargeHelperValues()
        '********************************************************************************
        ' Purpose:  Sets Any Helper Values For New Pricing Logic
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            _typCalc.dPalletExcessWeightThreshold = _dPalletExcessWeightThreshold
            _typCalc.eBasicChargeMethod = _eBasicChargeMethod
            _typCalc.bAnyWeightBasedItems = _bAnyWeightBasedItems
            _typCalc.lstWeightBasedLines = _glWeightBasedLines
            _typCalc.lstWeightBasedProducts = _glWeightBasedProducts
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Pricing calculations for Extra Charges.
    '''</summary>
    Private Sub SetConsignmentExtraCharges(ByRef typConsignment As cls_TMS_Consignment, typLineChargeDetail As cls_TMSPricingLineChargeDetail, ByRef sErrorMessage As String)
        '********************************************************************************
        ' Purpose:  Handles Calculating Extra Charges
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            ' _typCalc must hold the current weight and pallet settings before the shared
            ' extra charge routines below read it. The lists are shared by reference, not
            ' copied.
            SetExtraChargeHelperValues()

            Dim dictCommodity As New Dictionary(Of Long, Decimal)
            Dim glProducts As New List(Of Long)

            'Create conversion factor dictionary
            For Each item In typLineChargeDetail._CommodityDetail
                dictCommodity.Add(item.Key, item.Value.CubicConversionUnit)
                ' Keeps each chargeable commodity ID once and skips IDs of zero or less.
                If glProducts.Contains(item.Value.ChargeableCommodityID) = False And item.Value.ChargeableCommodityID > 0 Then
                    glProducts.Add(item.Value.ChargeableCommodityID)
                End If
            Next

            ' Starts as Yes for each pricing run. SetConsignmentPricingStatus treats a No here
            ' as a pricing failure.
            typConsignment.ExtraChargesPricedOK = YesNoType.Yes

            clsTransportPricingCommon.GenerateAutomaticExtraCharges(typConsignment, _typCalc, _typSRDefaults, _glAssocPrcCodes, _typFuelLevyCode, dictCommodity, glProducts, _eOverallMethod, _typConnection)
            clsTransportPricingCommon.CalcAndDescribeExtraCharges(typConsignment, _typCalc, _typCommodityVar, _glAssocPrcCodes, _typSRDefaults,
                                                                dictCommodity, glProducts, sErrorMessage, _eOverallMethod, _sCubicUOM, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Sets Pricing OK flag on Consignment based on the line prices and extra charges.
    '''</summary>
    Private Sub SetConsignmentPricingStatus(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Handles Setting the Consignment Pricing OK Flag Based On Line Prices
        '           and Extra Charges
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            ' Extra charge failure takes precedence. A No from the lines is never turned back
            ' to Yes here.
            typConsignment.PricedOK = AllConsignmentLinesPricedOK(typConsignment)

            If typConsignment.ExtraChargesPricedOK = YesNoType.No Then
                typConsignment.PricedOK = YesNoType.No
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Sets The Warning Message.
    '''</summary>
    Private Sub SetConsignmentPricingAlerts(ByRef typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String)
        '********************************************************************************
        ' Purpose:  Handles Showing Alert Messages.
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            ' Show Message Once Off
            If Not sErrorMessage = "" Then
                If Not _typConnection.chlHandler.SuppressMessages Then
                    _typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Sets Override Sub-Total Result.
    '''</summary>
    Private Sub SetConsignmentPricingOverrideResult(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Describes the SubTotal and any override of it
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            ' Show Overide Information
            typConsignment.ConsignmentCalcDescription.AppendLine($"Consignment Sub total {FormCurrency(typConsignment.SubTotal)} + Extra Charges {FormCurrency(typConsignment.ExtraCharges)} = {FormCurrency(typConsignment.SubTotal + typConsignment.ExtraCharges)}")

            'Message if Consignment Price is Manually Overridden
            If typConsignment.OverrideSubTotal = YesNoType.Yes And typConsignment.ConsignmentLines.Count > 0 Then
                typConsignment.PricedOK = YesNoType.Yes
                typConsignment.ConsignmentCalcDescription.AppendLine("Subtotal overridden")
            End If
            ' If both override flags are Yes, the same note is appended twice.
            If typConsignment._ChargeOverrideSubtotal = YesNoType.Yes Then
                typConsignment.ConsignmentCalcDescription.AppendLine("Subtotal overridden")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Sets Consignments Result That Have No Lines.
    '''</summary>
    Private Sub SetConsignmentNoLinesResult(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Handles setting pricing result for consignments that have no lines ie
        '           Extra Charges and Setting the Finalise Pricing Result
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            With typConsignment
                ' Zero Quantities etc If Consignment Has No Lines
                If .ConsignmentLines.Count = 0 Then
                    .ExtraCharges = 0
                    .ExtraChargesPricedOK = YesNoType.No
                    .SubTotal = 0
                    .Tax = 0
                    .Total = 0
                    .ConsignmentCalcDescription.AppendLine("No consignment lines")
                    .PricedOK = YesNoType.No
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Rounds Consignment Totals.
    '''</summary>
    Private Sub SetConsignmentRoundedTotals(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Sets Rounded Totals
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            With typConsignment
                ' Round The SubTotal
                .SubTotal = gcmlFunction.RoundNumber(.SubTotal, 2)

                ' Set Tax Variables (Setup Parameters)
                Dim decTaxRate As Decimal = 0
                ' Tax-exempt customers keep a rate of 0, so Tax is 0 and Total equals SubTotal
                ' + ExtraCharges.
                If typConsignment.Customer.TaxExemptFlag = YesNoType.No Then
                    decTaxRate = clsTax.GetDefaultTaxRate(_typConnection)
                End If

                ' Calculate and Round The Tax
                .Tax = gcmlFunction.RoundNumber((.SubTotal + .ExtraCharges) * decTaxRate / 100, -1) 'round to the next cent not dollar
                .Total = .SubTotal + .ExtraCharges + .Tax
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Initializes Work Variables.
    '''</summary>
    Private Sub SetConsignmentInitialise(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Initializes the Work Variables
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            With typConsignment
                ' * Zero Quantities etc 
                If .OverrideSubTotal = YesNoType.No Then .SubTotal = 0
                .OrgSubTotal = 0
                ._OnforwardingSubTotal = 0
                .CubicWeight = 0
                .ChargeWeight = 0
                ' Set OverrideErrChg to No 
                ._ChargeOverrideSubtotal = YesNoType.No
            End With

            ' Set Update ChargeRequired flag to true only if autopopulated flag equals No at beginning (will be updated in detect charges)
            For Each typEC In typConsignment.ExtraChargeLines
                If typEC.Override = YesNoType.No Then
                    ' Assigns the comparison result: charges not auto-populated start as
                    ' required, and auto-populated ones start as not required. Overridden
                    ' charges keep their flag.
                    typEC._ChargeRequired = typEC.AutoPopulated = YesNoType.No
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Aggregates Subtotals.
    '''</summary>
    Private Sub SetConsignmentAggregateSubTotal(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Handles sum the sub total from the lines. This is done in two parts:
        '             1) If we rate an entire consignment the sub total is set directly (Replaces the value from the Lines pricing).
        '             2) If we rate only a single consignment line then it is added into the sub total from line pricing.
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            Dim bOverManLine As Boolean

            With typConsignment

                ' * Sum the sub total from the lines since we are pricing the entire consignment
                If .OverrideSubTotal = YesNoType.No And ._ChargeOverrideSubtotal = YesNoType.No Then .SubTotal = _typCalc.TotalCommodityPrice +
                                                                                                                _typCalc.TotalWeightPrice +
                                                                                                                _typCalc.TotalPalletCharges

                For Each typLine In typConsignment.ConsignmentLines
                    If typLine.ManualPrice = 1 Then
                        bOverManLine = True
                        Exit For
                    End If
                Next

                ' If any line is manually priced, OrgSubTotal takes the current SubTotal,
                ' which may be an override. Otherwise it is the calculated price sum.
                If bOverManLine Then
                    .OrgSubTotal = .SubTotal
                Else
                    .OrgSubTotal = _typCalc.TotalCommodityPrice +
                                   _typCalc.TotalWeightPrice +
                                   _typCalc.TotalPalletCharges
                End If
                ' Onforwarding subtotal comes from the commodity onforwarding price only.
                ._OnforwardingSubTotal = _typCalc.TotalCommodityPrice_Onforwarding
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Gets Senderreceiver Defaults.
    '''</summary>
    Private Sub GetSenderReceiverDefault(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Handles Obtaining the Sender/Receiver Debtor Defaults So We Can Work Out 
        '           Flag Settings
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            With typConsignment
                ' The result is held in _typSRDefaults and passed to the extra charge
                ' generation and calculation.
                _typSRDefaults = clsSenderReceiverDefault.GetSenderReceiverDefault(.SenderID, .ReceiverID, .DebtorID, _typConnection)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''If The Debtor Has A New Pricing Method Then Get The Rules.
    '''</summary>
    Private Sub GetDebtorBasedRules(ByRef typConsignment As cls_TMS_Consignment)
        '********************************************************************************
        ' Purpose:  Handles Obtaining The Debtor Based Rule Variables if The Debtor Has A
        '           New Pricing Method Set.
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try

            Dim sDebtorPricingMthd As String = String.Empty

            clsTransportPricingCommon.DetermineDebtorBasedRules(typConsignment, _typConnection, sDebtorPricingMthd, _eOverallMethod, _eBasicChargeMethod)

            ' Appends the method name after DetermineDebtorBasedRules, which may also set
            ' _eOverallMethod and _eBasicChargeMethod.
            typConsignment.ConsignmentCalcDescription.AppendLine($"Customer pricing method: {sDebtorPricingMthd}")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Gets Potential Extra Charge Pricing Codes.
    '''</summary>
    Private Sub GetPotentialExtraCharges(ByRef typConsignment As cls_TMS_Consignment,
                                         ByVal typMainPricingCode As clsNewPricingCodeVariables)
        '********************************************************************************
        ' Purpose:  Loads all the extra charge method possibilies
        '
        ' Returns:  Nothing
        '********************************************************************************
        Try
            Dim glProductCodes As List(Of Long)
            glProductCodes = clsTransportPricingCommon.GetAllChargeableProducts(typConsignment, _typCommodityVar, _typConnection)
            ' _glAssocPrcCodes is iterated by GetCubicConversionUnit and passed to the extra
            ' charge routines, so this must run before them. If it fails, the previous list is
            ' kept.
            _glAssocPrcCodes = typMainPricingCode.LoadAllExtraChargePricingCodes(typConsignment, glProductCodes, True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub

    '''<summary>
    '''Gets Awb Cubic Conversation Factor.
    '''</summary>
    Public Function GetCubicConversionUnit(ByRef typConsignment As cls_TMS_Consignment, ByVal lLineNumber As Long, typMainPricingCode As clsNewPricingCodeVariables) As Decimal Implements IConsignmentPricingInterface.GetCubicConversionUnit
        '********************************************************************************
        ' Purpose:  Gets AWB Cubic Conversion Factor and Sets Using Reciprocal Zones.
        '           If This Is Called From Extra Charge Pricing Then We Need To Run The
        '           Same Pricing Logic Again For This Line.
        '********************************************************************************
        Dim decCubicConv As Decimal = 0
        Try
            ' If We Are Calling This From Extra Charge Pricing We Don't Need To Go Through
            ' This Logic Again.
            With typConsignment
                With .ConsignmentLines(lLineNumber)
                    ' Each line's conversion is cached after the first lookup, so later calls,
                    ' such as from extra charge pricing, return the stored value without
                    ' searching again.
                    If ._bSearchForCubicConv Then
                        decCubicConv = ._decCubicConversion
                        Return decCubicConv
                    End If
                End With

                Dim bPricingOK As Boolean = False

                ' Top and Tailing Variables 
                Dim typPricingSearch As New cls_PricingSearch

                Dim lProductCode As Long
                lProductCode = clsCommodityFunction.GetChargeableCommodity(.ConsignmentLines(lLineNumber).CommodityID, _typConnection, _typCommodityVar)

                For Each typPricingParameterCode In _glAssocPrcCodes
                    ' The reciprocal flags are copied from every code examined. They are left
                    ' set to those of the last code looked at before the loop ends or exits.
                    typMainPricingCode.UsingReciprocalChargeZone = typPricingParameterCode.UsingReciprocalChargeZone
                    typMainPricingCode.UsingReciprocalDeliveryZones = typPricingParameterCode.UsingReciprocalDeliveryZones
                    typMainPricingCode.UsingReciprocalAreas = typPricingParameterCode.UsingReciprocalAreas
                    typMainPricingCode.UsingReciprocalDepots = typPricingParameterCode.UsingReciprocalDepots

                    Select Case typPricingParameterCode.eInternalPricingEnum
                        Case enumInternalPricingCode.AIR_PLT_STD
                            bPricingOK = True
                            ' ASSIGN VALUES TO THE CODE
                            typPricingSearch = typPricingParameterCode.AssignValuesToPricingCode(typConsignment, lLineNumber)
                            ' * Only Search Using The Product Code
                            typPricingParameterCode.SetPricingTableID(enumPricingTableType.Commodity_Cube_Conversions, lProductCode)
                            ' ASSIGN SEARCH
                            typPricingParameterCode.AssignToPricingSearch(typPricingSearch, enumPricingTableType.Principal)
                            ' SEARCH
                            bPricingOK = typPricingParameterCode.SearchPricingValues(typPricingSearch, True, True, False) = TrueFalseErrorType.True
                            ' Only the first AIR_PLT_STD or AIR_OST_STD code is used, and both
                            ' search the same cube conversion table by chargeable product.
                            Exit For

                        Case enumInternalPricingCode.AIR_OST_STD
                            bPricingOK = True

                            typPricingSearch = typPricingParameterCode.AssignValuesToPricingCode(typConsignment, lLineNumber)

                            typPricingParameterCode.SetPricingTableID(enumPricingTableType.Commodity_Cube_Conversions, lProductCode)
                            typPricingParameterCode.AssignToPricingSearch(typPricingSearch, enumPricingTableType.Principal)
                            bPricingOK = typPricingParameterCode.SearchPricingValues(typPricingSearch, True, True, False) = TrueFalseErrorType.True
                            Exit For

                    End Select
                Next
                ' A failed or missing search still reads FixedValue and caches it. When no
                ' code matches, the value comes from the empty cls_PricingSearch created
                ' above.
                If bPricingOK = False Then
                    clsCommonFunctions.DebugWriteline("Cubic conversion not found!")
                End If

                decCubicConv = typPricingSearch.FixedValue
                If _bUseTonnesForWeightCalculation Then
                    ' Scales the factor by 1000 when weights are in tonnes, e.g. 0.25 becomes
                    ' 250.
                    decCubicConv = decCubicConv * 1000
                End If
                With .ConsignmentLines(lLineNumber)
                    ' The cached flag is set only after a value is computed. If an exception
                    ' occurs earlier, the next call searches again.
                    ._bSearchForCubicConv = True
                    ._decCubicConversion = decCubicConv
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' Returns 0 if an exception occurs before a value is found.
        Return decCubicConv
    End Function

End Class
