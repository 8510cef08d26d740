Imports LANTAVIA.Enums

Partial Public Class clsTransportPricingCommon
    ''' <summary>
    ''' Keys already written to the log, each the source text joined directly to the message. Being
    ''' Shared, it is used by every caller in the process and only grows, so a given source and
    ''' message pair is logged once per process.
    ''' </summary>
    Private Shared _lstErrorsLogged As New List(Of String)
    ''' <summary>
    ''' Single formatter for every money figure in the calculation notes, so amounts read the same
    ''' in all of them.
    ''' </summary>
    Private Shared Function FormCurrency(decValue As Decimal) As String

        Return gcmlFunction.FormatCurrency(decValue, 2, 4)

    End Function
    ''' <summary>
    ''' Single formatter for quantities, weights and cubic figures in the notes.
    ''' </summary>
    Private Shared Function FormQty(decValue As Decimal) As String

        Return gcmlFunction.FormatQuantity(decValue, 0, 2, 4)

    End Function
    ''' <summary>
    ''' Logs an error through the connection's handler only the first time this source and message
    ''' pair is seen. Returns True whether it logged or skipped a repeat; False only when logging
    ''' itself threw and was reported instead.
    ''' </summary>
    Public Shared Function LogErrorOnce(sSource As String, sMsg As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
            ' The key is recorded only after LogError returns, so a call that throws while logging
            ' is not remembered and the same message is tried again next time.
            If Not _lstErrorsLogged.Contains(sSource & sMsg) Then
                typConnection.chlHandler.LogError(sSource, sMsg)
                _lstErrorsLogged.Add(sSource & sMsg)
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resolves, through the ByRef outputs, how this consignment's debtor is priced. The overall
    ''' method falls back from the debtor's own setting to the client preference
    ''' DEFAULT_PRICING_METHOD and then to BREAK_DOWN_EACH_LINE; the basic charge method falls back
    ''' from the debtor's setting straight to ENTER_WEIGHT_BASIC_CHARGE. typDebtor receives the
    ''' result of Clone on the consignment's customer.
    ''' </summary>
    Public Shared Sub DetermineDebtorBasedRules(
    ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
    ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars,
    Optional ByRef sDecribeOverallPricingMethod As String = "",
    Optional ByRef eOverallMethod As LANTAVIA.Enums.enumConOverallPricingMethod = LANTAVIA.Enums.enumConOverallPricingMethod.BREAK_DOWN_EACH_LINE,
    Optional ByRef eBasicChargeMethod As LANTAVIA.Enums.enumWeightBasicChargeMethod = LANTAVIA.Enums.enumWeightBasicChargeMethod.ENTER_WEIGHT_BASIC_CHARGE,
    Optional ByRef typDebtor As LANTAVIA.Entities.cls_Debtor = Nothing
    )
        Try
            typDebtor = typConsignment.Customer.Clone

            ' Stays as the description if an exception stops the method before the final lookup
            ' below.
            sDecribeOverallPricingMethod = "Not found"
            ' A method ID of zero or less means the debtor has none set, so no parameter lookup is
            ' made.
            If typDebtor.ConsignmentPricingMethod <= 0 Then
                eOverallMethod = enumConOverallPricingMethod.Undefined
            Else
                eOverallMethod = clsParamVar.GetEnum(typConnection, "CON_OVERALL_PRICING_METHOD", typDebtor.ConsignmentPricingMethod, ReturnTypes.NumField1, False)
            End If
            If eOverallMethod = enumConOverallPricingMethod.Undefined Then
                ' Debtor gave nothing usable: use the client-wide default. A NotFound result from
                ' that lookup is folded into Undefined so the last fallback below applies.
                eOverallMethod = clsParamVar.GetEnum(typConnection, "CON_OVERALL_PRICING_METHOD", clsClientPreferences.GetClientPrefDefaultID("DEFAULT_PRICING_METHOD", typConnection), ReturnTypes.NumField1, False)
                If eOverallMethod = enumConOverallPricingMethod.NotFound Then
                    eOverallMethod = enumConOverallPricingMethod.Undefined
                End If
            End If
            ' Example: debtor method 0 and no DEFAULT_PRICING_METHOD preference gives Undefined,
            ' then NotFound, then Undefined again, and finally BREAK_DOWN_EACH_LINE. So, barring
            ' an exception, the caller never gets Undefined back.
            If eOverallMethod = enumConOverallPricingMethod.Undefined Then
                eOverallMethod = enumConOverallPricingMethod.BREAK_DOWN_EACH_LINE
            End If
            ' The description is read for the method actually chosen, fallback included, by
            ' matching the method value against NumField1 of CON_OVERALL_PRICING_METHOD.
            sDecribeOverallPricingMethod = clsParamVar.GetValue(typConnection, "CON_OVERALL_PRICING_METHOD", ReturnTypes.NumField1, eOverallMethod, ReturnTypes.Description, False, False)

            If typDebtor.WeightBasicChargeMethod <= 0 Then
                eBasicChargeMethod = enumWeightBasicChargeMethod.Undefined
            Else
                ' Same pattern as the overall method, but with no client-preference step between
                ' the debtor's value and the hard default.
                eBasicChargeMethod = CInt(Val(clsParamVar.GetEnum(typConnection, "WEIGHT_BASIC_CHARGE_METHOD", typDebtor.WeightBasicChargeMethod, ReturnTypes.NumField1, False)))
            End If
            If eBasicChargeMethod = enumWeightBasicChargeMethod.Undefined Then
                eBasicChargeMethod = enumWeightBasicChargeMethod.ENTER_WEIGHT_BASIC_CHARGE
            End If
        Catch ex As Exception
            ' On an exception the ByRef outputs keep whatever they held when it happened, which
            ' can be a partial result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces both consignment-level note builders, discarding notes from any earlier pricing
    ''' run. Every method that appends to them depends on this having run first.
    ''' </summary>
    Public Shared Sub InitialisePricingDescriptions(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            typConsignment.ExtraChargeCalcDescription = New Text.StringBuilder
            typConsignment.ConsignmentCalcDescription = New Text.StringBuilder
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the notes of one line, addressed by its index in ConsignmentLines, and, only when the
    ''' main pricing method calculates each line, writes what the line holds. With other methods
    ''' CommodityDetailDesc is left empty.
    ''' </summary>
    Public Shared Sub InitialisePricingLineDescriptions(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, iLinenumber As Integer, ByRef typCommodityVar As clsCommodityVariables, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typConsignLineComChrgDtl As cls_ConsignmentLineCommodityChargeDetail
            Dim sQty As String = String.Empty

            With typConsignment.ConsignmentLines(iLinenumber)
                .CalcDescription = New Text.StringBuilder
                .CommodityDetailDesc = New Text.StringBuilder

                If clsTransportPricingInfo.DoesMainPricingCalculateEachLine(typConnection) = True Then
                    If .CommodityID > 0 Then
                        ' The chargeable commodity can differ from the line's own commodity, and
                        ' the difference is reported below.
                        typConsignLineComChrgDtl = clsCommodityFunction.GetChargeableCommodity(.CommodityID, ._CommodityCode, typConnection, typCommodityVar)

                        ' A line with items is described by its item count; otherwise by its
                        ' pallet count, even when that is zero. Example: 0 items and 3 pallets
                        ' reads as the pallet count followed by "of" and the commodity code.
                        If .Metrics.Items > 0 Then
                            sQty = FormQty(.Metrics.Items)
                        Else
                            sQty = FormQty(.Metrics.Pallets)
                        End If

                        .CommodityDetailDesc.AppendLine(String.Format("{0} of {1}", sQty, ._CommodityCode))
                        ' Written only when the commodity is charged as another commodity, so the
                        ' reader sees which card priced it.
                        If typConsignLineComChrgDtl.ChargeableCommodityID <> .CommodityID Then
                            .CommodityDetailDesc.AppendLine(String.Format("Charged as {0}", typConsignLineComChrgDtl.ChargeableCommodityCode))
                        End If
                    Else
                        ' Without a commodity, each metric above zero gets its own note line, and
                        ' a line with none of them gets no detail.
                        sQty = FormQty(.Metrics.Items)
                        If .Metrics.Items > 0 Then
                            .CommodityDetailDesc.AppendLine(String.Format("{0} items", sQty))
                        End If
                        If .Metrics.Weight > 0 Then
                            .CommodityDetailDesc.AppendLine(String.Format("Weight {0} Kgs", FormQty(.Metrics.Weight)))
                        End If
                        If .Metrics.Pallets > 0 Then
                            .CommodityDetailDesc.AppendLine(String.Format("{0} Pallets", FormQty(.Metrics.Pallets)))
                        End If
                    End If
                    ' Dangerous goods are recognised from NumField1 of the line's FREIGHT_TYPE
                    ' entry; Val turns a blank or non-numeric value into 0, which does not match.
                    If CInt(Val(clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, .FreightTypeID, ReturnTypes.NumField1, False, False))) = eFreightType.Dangerous_Goods Then
                        .CommodityDetailDesc.AppendLine(String.Format("Dangerous Goods"))
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Writes a summary of which zones or areas the pricing code was searched on and whether the
    ''' last search matched them, and puts it at the front of ConsignmentCalcDescription. Three
    ''' table kinds are checked in turn: the charge zone (ZONES_NA), the from and to delivery zone
    ''' pair, and the sender and receiver area pair. A later zone block overwrites the text of an
    ''' earlier one, while the area block is appended below any zone text.
    ''' </summary>
    Public Shared Sub InsertSummaryGeographyDescription(typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, typPrcCode As clsNewPricingCodeVariables, typConnection As LANTAVIA.Interfaces.IConnectionVars, bMultiplePrices As Boolean)
        Try
            Dim sFromCode As String = String.Empty
            Dim sToCode As String = String.Empty
            Dim lMatchID As Long
            Dim bFromMatched As Boolean = False
            Dim bToMatched As Boolean = False
            Dim sGeographyDetails As String = String.Empty

            If typPrcCode.Contains(enumPricingTableType.ZONES_NA) = True Then
                If typPrcCode.LastPricingSearch IsNot Nothing Then
                    ' The charge zone counts as matched when the last search found a positive
                    ' ZONES_NA row that either is the consignment's charge zone or belongs to a
                    ' code using reciprocal charge zones. Both ends are flagged together because
                    ' one charge zone covers both ends.
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.ZONES_NA, typPrcCode.LastPricingSearch, lMatchID) = True AndAlso ((typPrcCode.UsingReciprocalChargeZone = True Or lMatchID = typConsignment.ChargeZoneID) And lMatchID > 0) Then
                        bFromMatched = True
                        bToMatched = True
                    End If
                    ' Zone codes are filled in only when the code has none yet, from the from and
                    ' to delivery zones of the consignment's charge zone. They are written onto
                    ' typPrcCode, so later calls reuse them.
                    If typPrcCode.SenderDelZoneCode = "" Then
                        Dim ChrgZone As LANTAVIA.Entities.cls_ChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZone(typConsignment.ChargeZoneID, typConnection)
                        If ChrgZone.ID > 0 Then
                            typPrcCode.SenderDelZoneCode = clsParamVar.GetValue(typConnection, "DELIV_ZONE", ReturnTypes.ID, ChrgZone.FromDeliveryZoneID, ReturnTypes.Code, False, False)
                            typPrcCode.SenderDelZoneDesc = clsParamVar.GetValue(typConnection, "DELIV_ZONE", ReturnTypes.ID, ChrgZone.FromDeliveryZoneID, ReturnTypes.Description, False, False)
                            typPrcCode.ReceiverDelZoneCode = clsParamVar.GetValue(typConnection, "DELIV_ZONE", ReturnTypes.ID, ChrgZone.ToDeliveryZoneID, ReturnTypes.Code, False, False)
                            typPrcCode.ReceiverDelZoneDesc = clsParamVar.GetValue(typConnection, "DELIV_ZONE", ReturnTypes.ID, ChrgZone.ToDeliveryZoneID, ReturnTypes.Description, False, False)
                        End If
                    End If
                End If
                ' The code is put in front of the description only when the description does not
                ' already contain it, compared case-insensitively. Example: code "Z1" and
                ' description "Sydney" give "Z1 Sydney", but "Zone Z1 North" stays as it is. An
                ' empty code is always contained, so the description is used alone.
                If typPrcCode.SenderDelZoneDesc.ToUpper.Contains(typPrcCode.SenderDelZoneCode.ToUpper) Then
                    sFromCode = (typPrcCode.SenderDelZoneDesc)
                Else
                    sFromCode = String.Format("{0} {1}", typPrcCode.SenderDelZoneCode, typPrcCode.SenderDelZoneDesc)
                End If
                If typPrcCode.ReceiverDelZoneDesc.ToUpper.Contains(typPrcCode.ReceiverDelZoneCode.ToUpper) Then
                    sToCode = (typPrcCode.ReceiverDelZoneDesc)
                Else
                    sToCode = String.Format("{0} {1}", typPrcCode.ReceiverDelZoneCode, typPrcCode.ReceiverDelZoneDesc)
                End If
                ' Both ends need text for any charge-zone line to be written; an empty code and an
                ' empty description leave the summary blank.
                If bFromMatched = True And bToMatched = True And sFromCode <> "" And sToCode <> "" Then
                    sGeographyDetails = String.Format("From Zone {0} to Zone {1} (matched)", sFromCode, sToCode)
                ElseIf sFromCode <> "" And sToCode <> "" Then
                    sGeographyDetails = String.Format("From Zone {0} to Zone {1} (unmatched)", sFromCode, sToCode)
                End If
            End If

            ' The match flags are not reset before this block, so a charge-zone match above still
            ' counts here. Each side is flagged when the matched zone equals either of the
            ' consignment's delivery zones, so a card lane stored the other way round still reads
            ' as matched.
            If typPrcCode.Contains(enumPricingTableType.FromZone) = True And typPrcCode.Contains(enumPricingTableType.ToZone) = True Then
                If typPrcCode.LastPricingSearch IsNot Nothing Then
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.FromZone, typPrcCode.LastPricingSearch, lMatchID) = True Then
                        If lMatchID = typConsignment._FromDeliveryZoneID Then
                            bFromMatched = True
                        End If
                        If lMatchID = typConsignment._ToDeliveryZoneID Then
                            bFromMatched = True
                        End If
                    End If
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.ToZone, typPrcCode.LastPricingSearch, lMatchID) = True Then
                        If lMatchID = typConsignment._ToDeliveryZoneID Then
                            bToMatched = True
                        End If
                        If lMatchID = typConsignment._FromDeliveryZoneID Then
                            bToMatched = True
                        End If
                    End If
                End If
                If typPrcCode.SenderDelZoneDesc.ToUpper.Contains(typPrcCode.SenderDelZoneCode.ToUpper) Then
                    sFromCode = (typPrcCode.SenderDelZoneDesc)
                Else
                    sFromCode = String.Format("{0} {1}", typPrcCode.SenderDelZoneCode, typPrcCode.SenderDelZoneDesc)
                End If
                If typPrcCode.ReceiverDelZoneDesc.ToUpper.Contains(typPrcCode.ReceiverDelZoneCode.ToUpper) Then
                    sToCode = (typPrcCode.ReceiverDelZoneDesc)
                Else
                    sToCode = String.Format("{0} {1}", typPrcCode.ReceiverDelZoneCode, typPrcCode.ReceiverDelZoneDesc)
                End If
                If bFromMatched And bToMatched Then
                    sGeographyDetails = String.Format("From Zone {0} to Zone {1} (matched)", sFromCode, sToCode)
                ElseIf (typConsignment._FromDeliveryZoneID > 0 Or typConsignment._ToDeliveryZoneID > 0) Then
                    sGeographyDetails = String.Format("From Zone {0} to Zone {1} (unmatched)", sFromCode, sToCode)
                End If
            End If

            ' The area block starts from fresh flags and writes a line only when both areas
            ' matched, with the same either-direction rule as the zones. It never writes an
            ' unmatched line.
            If typPrcCode.Contains(enumPricingTableType.SenderArea) = True And typPrcCode.Contains(enumPricingTableType.ReceiverArea) = True Then
                bFromMatched = False
                bToMatched = False
                If typPrcCode.LastPricingSearch IsNot Nothing Then
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.SenderArea, typPrcCode.LastPricingSearch, lMatchID) = True Then
                        If lMatchID = typConsignment.SenderAreaID Then
                            bFromMatched = True
                        End If
                        If lMatchID = typConsignment.ReceiverAreaID Then
                            bFromMatched = True
                        End If
                    End If
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.ReceiverArea, typPrcCode.LastPricingSearch, lMatchID) = True Then
                        If lMatchID = typConsignment.ReceiverAreaID Then
                            bToMatched = True
                        End If
                        If lMatchID = typConsignment.SenderAreaID Then
                            bToMatched = True
                        End If
                    End If
                End If
                If typPrcCode.FromAreaDesc.ToUpper.Contains(typPrcCode.FromAreaCode.ToUpper) Then
                    sFromCode = (typPrcCode.FromAreaDesc)
                Else
                    sFromCode = String.Format("{0} {1}", typPrcCode.FromAreaCode, typPrcCode.FromAreaDesc)
                End If
                If typPrcCode.ToAreaDesc.ToUpper.Contains(typPrcCode.ToAreaCode.ToUpper) Then
                    sToCode = (typPrcCode.ToAreaDesc)
                Else
                    sToCode = String.Format("{0} {1}", typPrcCode.ToAreaCode, typPrcCode.ToAreaDesc)
                End If
                If bFromMatched And bToMatched Then
                    ' Keeps any zone line and puts the area line beneath it.
                    If sGeographyDetails <> "" Then
                        sGeographyDetails &= vbNewLine
                    End If
                    sGeographyDetails &= String.Format("From Area {0} to Area {1}", sFromCode, sToCode)
                End If
            End If

            If sGeographyDetails <> "" Then
                ' When several pricing codes priced the consignment, a "***" heading naming this
                ' code tells apart the summaries of the different codes.
                If bMultiplePrices Then
                    sGeographyDetails = "***" & typPrcCode.DescribePricingCode & vbNewLine & sGeographyDetails
                End If
                ' Inserting at position 0 puts the summary ahead of every note already written, so
                ' a second call places its text above the first call's text.
                typConsignment.ConsignmentCalcDescription.Insert(0, sGeographyDetails & vbNewLine)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "Pricing helpers"

    ''' <summary>
    ''' The date prices are looked up at: the pickup date (the actual one once known) when the
    ''' CONSIGNMENT preference PRICE_BY_PICKUP_DATE is Yes, otherwise the consignment date. Without a
    ''' date, today.
    ''' </summary>
    Public Shared Function GetConsignmentPricingDate(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Date
        ' Starts from the unset date so that a failure, or a missing date, falls through to today
        ' below.
        Dim dtmDate As Date = Date.MinValue
        Try
            If New clsDefaultValueVar(typConnection, "CONSIGNMENT").GetValue_DefaultValue("PRICE_BY_PICKUP_DATE") = clsYesNoVar.Yes(typConnection) Then
                ' A year above 1 means the actual pickup date has been set, since the unset value
                ' has year 1; otherwise the planned pickup date is used.
                dtmDate = If(typConsignment.ActualPickupDate.Year > 1, typConsignment.ActualPickupDate, typConsignment.PickupDate)
            Else
                dtmDate = typConsignment.Consignment_Date
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Any unset result, whatever the source, becomes today; the time part is dropped so
        ' lookups compare whole days.
        If dtmDate.Year <= 1 Then dtmDate = Date.Today
        Return dtmDate.Date
    End Function

    ''' <summary>
    ''' The PRICING_ITEM whose UOM type (NumField1, a UOM_TYPE entry) has the given unit; 0 when none.
    ''' </summary>
    Public Shared Function GetPricingItemFromUOMType(ByVal eType As eUOMType, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Long
        ' Two chained lookups: the UOM_TYPE row whose NumField1 holds the enum value, then the
        ' PRICING_ITEM row whose NumField1 holds that row's ID. The first miss returns 0 without
        ' making the second lookup.
        Dim lUOMTypeID As Long = clsParamVar.GetID(typConnection, "UOM_TYPE", CInt(eType), ReturnTypes.NumField1, False)
        If lUOMTypeID <= 0 Then Return 0
        Return clsParamVar.GetID(typConnection, "PRICING_ITEM", CInt(lUOMTypeID), ReturnTypes.NumField1, False)
    End Function

    ''' <summary>
    ''' The distinct commodities the consignment's lines are charged as.
    ''' </summary>
    Public Shared Function GetAllChargeableProducts(ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typCommodityVar As clsCommodityVariables, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As List(Of Long)
        ' The list is returned even after an error, holding the IDs gathered up to that point.
        Dim lstCommodities As New List(Of Long)
        Try
            If typConsignment.ConsignmentLines Is Nothing Then Return lstCommodities
            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                ' Lines without a commodity are skipped. Non-positive and repeated chargeable IDs
                ' are dropped, keeping first-seen order. Example: lines with commodities 10, 11
                ' and 12, where 10 and 11 are charged as 20, give [20, 12].
                If typLine.CommodityID <= 0 Then Continue For
                Dim lChargeableID As Long = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, typLine._CommodityCode, typConnection, typCommodityVar).ChargeableCommodityID
                If lChargeableID > 0 AndAlso Not lstCommodities.Contains(lChargeableID) Then lstCommodities.Add(lChargeableID)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstCommodities
    End Function

    ''' <summary>
    ''' False, with the reason in the line's calculation notes, when the sender/receiver defaults
    ''' make weight or cubic mandatory and the line has none.
    ''' </summary>
    Public Shared Function SenderReceiverDefaultsCheck(ByVal typSRDefaults As cls_SenderReceiverDefault, ByVal typLine As cls_TMS_ConsignmentLine, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Dim bOK As Boolean = True
        ' Without sender or receiver defaults there is nothing to enforce, so the line passes.
        ' Both checks below run, so a line missing both weight and cubic gets both reasons. The
        ' line's CalcDescription must already exist.
        If typSRDefaults Is Nothing Then Return True
        If typSRDefaults.MandatoryWeightFlag = YesNoType.Yes AndAlso typLine.Metrics.Weight <= 0 Then
            typLine.CalcDescription.AppendLine("* Weight is mandatory for this sender/receiver")
            bOK = False
        End If
        If typSRDefaults.MandatoryCubicFlag = YesNoType.Yes AndAlso typLine.Metrics.Cubic <= 0 Then
            typLine.CalcDescription.AppendLine("* Cubic is mandatory for this sender/receiver")
            bOK = False
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Adds to the line's calculation notes how its chargeable weight was reached: from the cubic
    ''' at the conversion rate (bCubicCharged) or from the dead weight.
    ''' </summary>
    Public Shared Sub DescribeCubicConversion(ByVal bCubicCharged As Boolean, ByVal typLine As cls_TMS_ConsignmentLine, ByVal decCubicConversion As Decimal,
                                              ByVal dCubic As Double, ByVal dChargeWeight As Double, ByVal sCubicUOM As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        ' Only formats the figures the caller passes in; nothing is recalculated, so the note
        ' shows exactly what was charged. sCubicUOM is the unit label printed after the weight.
        ' Example: cubic 2 m3 at 250 gives 500 charged by cubic weight.
        Try
            If bCubicCharged Then
                typLine.CalcDescription.AppendLine($"Cubic {FormQty(CDec(dCubic))} m3 x {FormQty(decCubicConversion)} = {FormQty(CDec(dChargeWeight))} {sCubicUOM} charged by cubic weight")
            Else
                typLine.CalcDescription.AppendLine($"Dead weight {FormQty(CDec(dChargeWeight))} {sCubicUOM} charged (cubic {FormQty(CDec(dCubic))} m3 x {FormQty(decCubicConversion)} is less)")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The price of decQty units that follow the decStartQty units already priced, each unit at the
    ''' rate of the quantity break it falls in, plus the fixed value of each break reached. sInfo
    ''' gets one "qty @ rate" part per break used.
    ''' </summary>
    Public Shared Function GetCumulativePrice(ByVal arrQtyBreaks() As cls_PricingQuantityBreak, ByVal decStartQty As Decimal, ByVal decQty As Decimal, ByRef sInfo As String) As Decimal
        ' Walks the breaks in ascending QtyFrom order, pricing only the part of each break that
        ' lies between decStartQty and decStartQty + decQty. Example: breaks 0–10 at 2.00 and 10
        ' upward (QtyTo 0) at 1.50 plus 5 fixed, start 8, quantity 5: the first gives 2 units ×
        ' 2.00 = 4, the second 3 units × 1.50 + 5 = 9.50, total 13.50.
        Dim decTotal As Decimal = 0
        Dim lstInfo As New List(Of String)
        ' With no breaks, 0 is returned and sInfo keeps whatever the caller passed in.
        If arrQtyBreaks Is Nothing Then Return 0
        Dim decEnd As Decimal = decStartQty + decQty
        For Each typBreak As cls_PricingQuantityBreak In arrQtyBreaks.OrderBy(Function(x) x.QtyFrom)
            Dim decFrom As Decimal = Math.Max(typBreak.QtyFrom, decStartQty)
            ' A QtyTo of zero or less means the break has no upper end, so it runs to the end of
            ' the quantity.
            Dim decTo As Decimal = If(typBreak.QtyTo > 0, Math.Min(typBreak.QtyTo, decEnd), decEnd)
            ' Breaks that lie wholly before the start or after the end have no units and are
            ' skipped, so they add neither a rate nor their fixed value. A zero quantity therefore
            ' gives 0 and an empty sInfo.
            If decTo <= decFrom Then Continue For
            Dim decUnits As Decimal = decTo - decFrom
            ' The fixed value is added once for each break that gets any units.
            decTotal += decUnits * typBreak.ValuePerUnit + typBreak.FixedValue
            lstInfo.Add($"{FormQty(decUnits)} @ {FormCurrency(typBreak.ValuePerUnit)}" & If(typBreak.FixedValue <> 0, $" + {FormCurrency(typBreak.FixedValue)}", ""))
        Next
        sInfo = String.Join(", ", lstInfo)
        Return decTotal
    End Function

    ''' <summary>
    ''' Same calculation wrapped in error handling; on an exception it reports it and returns 0,
    ''' with sInfo possibly unchanged.
    ''' </summary>
    Public Shared Function GetCumulativePrice(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal arrQtyBreaks() As cls_PricingQuantityBreak, ByVal decStartQty As Decimal, ByVal decQty As Decimal, ByRef sInfo As String) As Decimal
        Try
            Return GetCumulativePrice(arrQtyBreaks, decStartQty, decQty, sInfo)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The index of the consignment's extra charge line for the charge (or, with a charge ID below 1,
    ''' the line whose charge code is sChargeCode); -1 when none.
    ''' </summary>
    Public Shared Function GetExtraChargeRowIndex(ByVal arrLines() As cls_TMS_ConsignmentExtraCharges, ByVal lChargeID As Long, ByVal sChargeCode As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Integer
        ' With a positive charge ID only the ID is compared. Otherwise the charge code is
        ' compared, and a line with a blank code never matches. The first matching line wins.
        ' Example: ID 0 and code "FUEL" returns the first line whose code is "FUEL".
        If arrLines Is Nothing Then Return -1
        For i As Integer = 0 To arrLines.Length - 1
            If lChargeID > 0 Then
                If arrLines(i).ChargeID = lChargeID Then Return i
            ElseIf arrLines(i)._ChargeCode <> "" AndAlso arrLines(i)._ChargeCode = sChargeCode Then
                Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Makes sure the consignment has a line for the extra charge linked to the pricing code, with
    ''' decQuantity (an overridden line, or any existing line with bKeepQuantity, keeps its own).
    ''' intExtraCharge gets the line's index. False when no active extra charge is linked to the code.
    ''' </summary>
    Public Shared Function EnsureExtraChargeAdded(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                                  ByVal prcCode As clsNewPricingCodeVariables, ByVal typSearch As cls_PricingSearch, ByVal decQuantity As Decimal,
                                                  ByRef intExtraCharge As Integer, ByVal bKeepQuantity As Boolean) As Boolean
        ' Set first so the caller sees -1 after any early return or exception.
        intExtraCharge = -1
        Try
            ' The extra charge is the active one whose PricingCodePID is this pricing code's ID.
            Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & prcCode.prmPricingCode.ID & " AND Active = 1", typConnection)
            If typCharge Is Nothing OrElse typCharge.ID <= 0 Then Return False
            ' An empty array lets the index lookup and the growth below work the same as for a
            ' consignment that already has lines.
            If typConsignment.ExtraChargeLines Is Nothing Then typConsignment.ExtraChargeLines = New cls_TMS_ConsignmentExtraCharges() {}
            intExtraCharge = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typCharge.ID, typCharge.Code, typConnection)
            If intExtraCharge < 0 Then
                Dim typLine As New cls_TMS_ConsignmentExtraCharges With {.ConsignmentID = typConsignment.ID, .ChargeID = typCharge.ID, .Description = typCharge.Description,
                                                                         .Quantity = decQuantity, .GLAccountID = typCharge.GLAccountID, .AutoPopulated = YesNoType.Yes,
                                                                         ._ChargeCode = typCharge.Code, ._ApplyFuelLevy = typCharge.ApplyFuelLevy, ._UseCostCentreFlag = typCharge.UseCostCentreFlag}
                Dim arrLines() As cls_TMS_ConsignmentExtraCharges = typConsignment.ExtraChargeLines
                ' The new line goes at the index equal to the old length: with 3 lines, ReDim
                ' Preserve to index 3 gives 4 lines and the new one is at index 3.
                intExtraCharge = arrLines.Length
                ReDim Preserve arrLines(intExtraCharge)
                arrLines(intExtraCharge) = typLine
                ' ReDim Preserve works on the local array variable, so the grown array is assigned
                ' back to the consignment.
                typConsignment.ExtraChargeLines = arrLines
            ElseIf Not bKeepQuantity AndAlso typConsignment.ExtraChargeLines(intExtraCharge).Override <> YesNoType.Yes Then
                typConsignment.ExtraChargeLines(intExtraCharge).Quantity = decQuantity
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region


#Region "Total ranges"

    ''' <summary>
    ''' The TOTAL_CUBIC range (Param, from NumField1 up to NumField2, 0 = no upper end) the
    ''' consignment's total cubic falls in; a range for the debtor (NumField3) wins over one for all
    ''' debtors (0). 0 when none.
    ''' </summary>
    Public Shared Function GetTotalCubicParamID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dblTotalCubic As Double, ByVal lDebtorID As Long) As Long
        ' A charge type of -1 leaves NumField4 out of the query, so cubic ranges ignore charge
        ' types.
        Return GetRangeParamID(typConnection, "TOTAL_CUBIC", dblTotalCubic, lDebtorID, -1)
    End Function

    ''' <summary>
    ''' The TOTAL_ITEMS range the total item count falls in, as GetTotalCubicParamID; a range for the
    ''' charge type (NumField4) wins over one for all charge types (0).
    ''' </summary>
    Public Shared Function GetTotalItemsParamID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal dblTotalItems As Double, ByVal lDebtorID As Long, Optional ByVal lChargeTypeID As Long = 0) As Long
        ' With the default charge type of 0, only ranges for all charge types (NumField4 0 or
        ' null) can match.
        Return GetRangeParamID(typConnection, "TOTAL_ITEMS", dblTotalItems, lDebtorID, lChargeTypeID)
    End Function

    Private Shared Function GetRangeParamID(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal sParam As String, ByVal dblTotal As Double,
                                            ByVal lDebtorID As Long, ByVal lChargeTypeID As Long) As Long
        Try
            ' Both range ends are inclusive, and a null or zero NumField2 leaves the range
            ' open-ended, so a total equal to a boundary matches either range that shares it.
            Dim sSQL As String = "SELECT TOP 1 [ID] FROM [Param] WHERE [Param] = @Param AND [Active] = 1" &
                                 " AND ISNULL([NumField1], 0) <= @Total AND (ISNULL([NumField2], 0) = 0 OR [NumField2] >= @Total)" &
                                 " AND ISNULL([NumField3], 0) IN (0, @DebtorID)"
            If lChargeTypeID >= 0 Then sSQL &= " AND ISNULL([NumField4], 0) IN (0, @ChargeTypeID)"
            ' Debtor-specific rows sort first, then charge-type-specific ones, then the highest
            ' lower bound. Example: an open range from 0 for all debtors and a range 5–10 for
            ' debtor 7, with total 6 and debtor 7, returns the debtor 7 range.
            sSQL &= " ORDER BY ISNULL([NumField3], 0) DESC" & If(lChargeTypeID >= 0, ", ISNULL([NumField4], 0) DESC", "") & ", [NumField1] DESC"
            ' Values go in as query parameters rather than into the SQL text; a null parameter
            ' name is sent as an empty string.
            Dim dtsRange As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@Param", If(sParam, "")}, {"@Total", dblTotal}, {"@DebtorID", lDebtorID}, {"@ChargeTypeID", lChargeTypeID}})
            ' DatasetIsEmpty is three-way: False means a row came back; Error is reported; True,
            ' an empty result, falls through to 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRange)
                Case TrueFalseErrorType.False
                    Return CLng(dtsRange.Tables(0).Rows(0)("ID"))
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
#End Region


#Region "Fuel levy and financial status"

    ''' <summary>
    ''' The pallet excess weight limit (kg per pallet): the PRICING preference
    ''' PALLET_EXCESS_WEIGHT_THRESHOLD when set, otherwise dDefault.
    ''' </summary>
    Public Shared Function GetPalletExcessWeightThreshold(ByVal dDefault As Double, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Double
        Try
            ' Only a positive preference value replaces the default; zero, a missing value, or an
            ' exception leaves dDefault.
            Dim lThreshold As Long = New clsDefaultValueVar(typConnection, "PRICING").GetValue_DefaultValue("PALLET_EXCESS_WEIGHT_THRESHOLD")
            If lThreshold > 0 Then Return lThreshold
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dDefault
    End Function

    ''' <summary>
    ''' Prices the fuel levy line (the extra charge of the fuel levy pricing code, when the
    ''' consignment has one): its rate is the levy percentage found on the code's price card, its
    ''' total that percentage of the freight subtotal and of the extra charges that take the levy,
    ''' plus the card's fixed amount. The consignment's extra charges, tax and total follow.
    ''' </summary>
    Public Shared Sub CalculateFuelLevy(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                        ByVal typFuelLevyCode As clsNewPricingCodeVariables, ByVal typCalc As cls_TMSPricingCalculationVariables)
        Try
            ' With no levy code or no extra charge lines, nothing changes, and the totals below
            ' are not recomputed either.
            If typFuelLevyCode Is Nothing OrElse typConsignment.ExtraChargeLines Is Nothing Then Return
            Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & typFuelLevyCode.prmPricingCode.ID & " AND Active = 1", typConnection)
            ' The levy line must already be on the consignment, added for example by
            ' EnsureExtraChargeAdded; this method never adds it.
            If typCharge.ID <= 0 Then Return
            Dim iLevy As Integer = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typCharge.ID, typCharge.Code, typConnection)
            If iLevy < 0 Then Return
            With typConsignment.ExtraChargeLines(iLevy)
                ' A hand-overridden levy line keeps its figures, but the consignment's extra
                ' charges, tax and total are still recomputed below.
                If .Override <> YesNoType.Yes Then
                    Dim typSearch As cls_PricingSearch = typFuelLevyCode.AssignValuesToPricingCode(typConsignment, 0)
                    typFuelLevyCode.AssignToPricingSearch(typSearch, GetConsignmentPricingDate(typConsignment, typConnection))
                    typSearch.SearchQuantity = 1
                    If typFuelLevyCode.SearchPricingValues(typSearch) = TrueFalseErrorType.True Then
                        ' The levy line itself is left out of its own base. Example: subtotal
                        ' 1000, levy-bearing charges of 50 and 30, rate 10 and fixed 5 give 1080 ×
                        ' 10 / 100 + 5 = 113.
                        Dim decBase As Decimal = typConsignment.SubTotal
                        For i As Integer = 0 To typConsignment.ExtraChargeLines.Length - 1
                            If i <> iLevy AndAlso typConsignment.ExtraChargeLines(i)._ApplyFuelLevy = YesNoType.Yes Then decBase += CDec(typConsignment.ExtraChargeLines(i).Total)
                        Next
                        .Quantity = 1
                        .Rate = typSearch.VariableValue
                        .FixedAmount = typSearch.FixedValue
                        .Total = gcmlFunction.RoundNumber(decBase * CDec(typSearch.VariableValue) / 100 + CDec(typSearch.FixedValue), 2)
                        ._PricedOK = YesNoType.Yes
                        typConsignment.ExtraChargeCalcDescription.AppendLine($"Fuel levy {FormQty(CDec(typSearch.VariableValue))}% of {FormCurrency(decBase)} = {FormCurrency(CDec(.Total))}")
                    Else
                        ' When no rate is found the line is marked as not priced but keeps its
                        ' earlier rate and total, which still count in the sum below.
                        ._PricedOK = YesNoType.No
                        typConsignment.ExtraChargeCalcDescription.AppendLine("* Fuel levy rate not found")
                    End If
                End If
            End With
            With typConsignment
                ' ExtraCharges is the sum of every line's total, the levy line included.
                .ExtraCharges = CDec(.ExtraChargeLines.Sum(Function(x) x.Total))
                ' A tax-exempt customer pays no tax; otherwise the default tax rate applies to
                ' subtotal plus extra charges.
                Dim decTaxRate As Decimal = If(.Customer IsNot Nothing AndAlso .Customer.TaxExemptFlag = YesNoType.Yes, 0, clsTax.GetDefaultTaxRate(typConnection))
                .Tax = gcmlFunction.RoundNumber((.SubTotal + .ExtraCharges) * decTaxRate / 100, -1)
                .Total = .SubTotal + .ExtraCharges + .Tax
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' After pricing, a consignment that is still Entered or Priced becomes Priced when it priced OK
    ''' and Entered (unpriced) when it did not. Later financial statuses are left as they are.
    ''' </summary>
    Public Shared Sub SetConsignmentFinancialStatus(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            ' The status row's NumField1 says which stage the consignment is at; any other stage,
            ' including one that does not map to a known stage, is left untouched.
            Select Case CType(clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID, ReturnTypes.NumField1, False), eConsignFinStatus)
                Case eConsignFinStatus.Entered, eConsignFinStatus.Priced
                    Dim eNew As eConsignFinStatus = If(typConsignment.PricedOK = YesNoType.Yes, eConsignFinStatus.Priced, eConsignFinStatus.Entered)
                    Dim lNewID As Long = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", CInt(eNew), ReturnTypes.NumField1, False)
                    ' The ID is changed only when a CONSIGN_FIN_STATUS row exists for the target
                    ' stage.
                    If lNewID > 0 Then typConsignment.FinancialStatusID = lNewID
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region


#Region "Charge searches"

    ''' <summary>
    ''' When a consignment-level search found nothing, searches again with each line's values in
    ''' turn; the first line that finds a price wins and its search replaces typSearch. True when one
    ''' did.
    ''' </summary>
    Public Shared Function RetrySearchIfConsignmentLineBased(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef typSearch As cls_PricingSearch,
                                                             ByVal prcCode As clsNewPricingCodeVariables, ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment) As TrueFalseErrorType
        Try
            ' Without lines there is nothing to retry, so the result is False and no search is
            ' made.
            If typConsignment.ConsignmentLines Is Nothing Then Return TrueFalseErrorType.False
            For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                Dim typLineSearch As cls_PricingSearch = prcCode.AssignValuesToPricingCode(typConsignment, iLine)
                prcCode.AssignToPricingSearch(typLineSearch)
                ' Each line search uses the caller's quantity, so only the line-derived criteria
                ' differ from the consignment-level search.
                typLineSearch.SearchQuantity = typSearch.SearchQuantity
                If prcCode.SearchPricingValues(typLineSearch) = TrueFalseErrorType.True Then
                    typSearch = typLineSearch
                    ' LastPricingSearch is set to a clone of the winning line search, so
                    ' InsertSummaryGeographyDescription reports the zones and areas of the line
                    ' that matched.
                    prcCode.LastPricingSearch = typLineSearch.Clone
                    Return TrueFalseErrorType.True
                End If
            Next
            Return TrueFalseErrorType.False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Error is returned only after an exception; a line whose search gives Error is treated
        ' like a miss and the loop moves to the next line.
        Return TrueFalseErrorType.Error
    End Function

    ''' <summary>
    ''' The consignment's extra charge line of the associated pricing code with the given internal
    ''' code, priced from its card (searched for the chargeable commodity lChargeableCommodityID when
    ''' given): bFound tells whether a price was found (else the line keeps a rate of 0). With
    ''' bAddIfMissing the line is added when the consignment has none. A new, unattached line when
    ''' no such code is associated.
    ''' </summary>
    Public Shared Function GetChargeFromExtraChargeItems(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal lstAssocPrcCodes As List(Of clsNewPricingCodeVariables),
                                                         ByVal eInternalCode As enumInternalPricingCode, ByRef bFound As Boolean, ByVal bAddIfMissing As Boolean,
                                                         ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, Optional ByVal lChargeableCommodityID As Long = 0) As cls_TMS_ConsignmentExtraCharges
        bFound = False
        Try
            ' The first associated code with the wanted internal code is used; a Nothing list is
            ' treated as empty.
            Dim prcCode As clsNewPricingCodeVariables = If(lstAssocPrcCodes, New List(Of clsNewPricingCodeVariables)).FirstOrDefault(Function(x) x.eInternalPricingEnum = eInternalCode)
            ' The new line returned here is not in the consignment, so setting its values does not
            ' reach the consignment.
            If prcCode Is Nothing Then Return New cls_TMS_ConsignmentExtraCharges
            Dim typSearch As cls_PricingSearch = prcCode.AssignValuesToPricingCode(typConsignment, 0)
            ' When a chargeable commodity is given, the code's commodity table value is set to it
            ' before the search criteria are assigned, and it stays set on prcCode after this
            ' call.
            If lChargeableCommodityID > 0 Then prcCode.SetPricingTableID(enumPricingTableType.COMMODITY_CODE, lChargeableCommodityID)
            prcCode.AssignToPricingSearch(typSearch)
            typSearch.SearchQuantity = 1
            bFound = prcCode.SearchPricingValues(typSearch) = TrueFalseErrorType.True
            Dim iLine As Integer = -1
            If bAddIfMissing Then
                ' The line is added with quantity 1 when missing; bKeepQuantity True leaves an
                ' existing line's quantity as it was.
                EnsureExtraChargeAdded(typConnection, typConsignment, prcCode, typSearch, 1, iLine, True)
            Else
                Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("PricingCodePID = " & prcCode.prmPricingCode.ID & " AND Active = 1", typConnection)
                iLine = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typCharge.ID, typCharge.Code, typConnection)
            End If
            ' With no line found or added, an unattached line is returned, and bFound still
            ' reports the search result.
            If iLine < 0 Then Return New cls_TMS_ConsignmentExtraCharges
            With typConsignment.ExtraChargeLines(iLine)
                ' The rate and fixed amount are set only when a price was found and the line is
                ' not overridden; the line's total is not recalculated here.
                If bFound AndAlso .Override <> YesNoType.Yes Then
                    .Rate = typSearch.VariableValue
                    .FixedAmount = typSearch.FixedValue
                End If
            End With
            Return typConsignment.ExtraChargeLines(iLine)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return New cls_TMS_ConsignmentExtraCharges
    End Function
#End Region


#Region "Excess weight and oversize"

    ''' <summary>
    ''' Sets the excess dimensions charge's search quantity to the number of items and pallets on
    ''' lines over the maximum dimensions (at least 1), and describes them in sScalesWeightEval.
    ''' </summary>
    Public Shared Sub PopulateOversizeChargePricingCriteria(ByVal prcCode As clsNewPricingCodeVariables, ByRef typSearch As cls_PricingSearch, ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                                            ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByRef sScalesWeightEval As String)
        Try
            ' Only lines flagged as over the maximum dimensions count.
            Dim lstOversize As List(Of cls_TMS_ConsignmentLine) = typConsignment.ConsignmentLines.Where(Function(x) x._DimensionsExceeded = YesNoType.Yes).ToList
            Dim decUnits As Decimal = lstOversize.Sum(Function(x) CDec(x.Metrics.Items + x.Metrics.Pallets))
            ' Example: one oversize line with 3 items and another with 2 pallets give 5. With no
            ' oversize line, or a sum below 1, the quantity is 1, so the search always has a
            ' positive quantity.
            typSearch.SearchQuantity = Math.Max(decUnits, 1D)
            ' sScalesWeightEval keeps the caller's value when no line is oversize.
            If lstOversize.Count > 0 Then sScalesWeightEval = $"{lstOversize.Count} line(s), {FormQty(decUnits)} unit(s) over the maximum dimensions"
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The excess weight charge of each line: the line's chargeable weight (the greater of dead
    ''' weight and converted cubic weight) over its limit (the pallet excess weight limit times its
    ''' items and pallets) is priced on the excess weight multiplier code's card. One entry per line
    ''' over its limit: Weight is the excess, Rate the line's charge.
    ''' </summary>
    Public Shared Function CalculateExtraChargeUsingExcessWeightMultiplier(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars, ByVal typConsignment As LANTAVIA.Entities.cls_TMS_Consignment,
                                                                           ByVal typCommodityVar As clsCommodityVariables, ByVal typCalc As cls_TMSPricingCalculationVariables,
                                                                           ByVal lstAssocPrcCodes As List(Of clsNewPricingCodeVariables), ByVal sCubicUOM As String) As List(Of cls_ConsignmentLineRate)
        Dim lstRates As New List(Of cls_ConsignmentLineRate)
        Try
            Dim prcCode As clsNewPricingCodeVariables = If(lstAssocPrcCodes, New List(Of clsNewPricingCodeVariables)).FirstOrDefault(Function(x) x.eInternalPricingEnum = enumInternalPricingCode.ExcessWeightMultiplier)
            ' Without an excess weight multiplier code, or without a positive threshold, no line
            ' is charged and the list is empty.
            If prcCode Is Nothing OrElse typCalc.dPalletExcessWeightThreshold <= 0 Then Return lstRates
            For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                Dim typLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(iLine)
                ' Example: weight 900 kg, cubic 2 m3 at 250 gives the greater of 900 and 500, so
                ' 900. With a threshold of 400 and 1 item plus 1 pallet the limit is 800, leaving
                ' 100 excess.
                Dim decWeight As Decimal = Math.Max(CDec(typLine.Metrics.Weight), typLine._decCubicConversion * CDec(typLine.Metrics.Cubic))
                Dim decLimit As Decimal = typCalc.dPalletExcessWeightThreshold * CDec(typLine.Metrics.Items + typLine.Metrics.Pallets)
                ' Lines at or under their limit are skipped. A line with no items or pallets has a
                ' limit of 0, so any weight on it is excess.
                If decWeight <= decLimit Then Continue For
                Dim typSearch As cls_PricingSearch = prcCode.AssignValuesToPricingCode(typConsignment, iLine)
                prcCode.AssignToPricingSearch(typSearch)
                ' The search quantity is the excess, so quantity breaks on the card are chosen by
                ' the excess weight.
                typSearch.SearchQuantity = decWeight - decLimit
                ' A line whose card search fails is skipped without a note or an entry.
                If prcCode.SearchPricingValues(typSearch) <> TrueFalseErrorType.True Then Continue For
                Dim decCharge As Decimal = (decWeight - decLimit) * CDec(typSearch.VariableValue) + CDec(typSearch.FixedValue)
                ' Rate holds the line's whole charge, not a per-unit rate: continuing the example,
                ' at 0.50 per unit plus 10 fixed, 100 × 0.50 + 10 = 60.
                lstRates.Add(New cls_ConsignmentLineRate With {.ConsignmentLineID = typLine.ID, .LineNumber = typLine.LineNumber, .Weight = decWeight - decLimit, .WeightLimit = decLimit, .Rate = decCharge})
                typLine.CalcDescription.AppendLine($"Excess weight {FormQty(decWeight - decLimit)} {sCubicUOM} over {FormQty(decLimit)} {sCubicUOM} = {FormCurrency(decCharge)}")
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstRates
    End Function
#End Region


End Class
