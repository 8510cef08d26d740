Imports LANTAVIA.Enums

Partial Public Class clsTransportPricingCommon
    ''' <summary>
    ''' Shared across all callers and never cleared, so each distinct source and message pair is
    ''' logged once per process.
    ''' </summary>
    Private Shared _lstErrorsLogged As New List(Of String)
    Private Shared Function FormCurrency(decValue As Decimal) As String

        Return gcmlFunction.FormatCurrency(decValue, 2, 4)

    End Function
    Private Shared Function FormQty(decValue As Decimal) As String

        Return gcmlFunction.FormatQuantity(decValue, 0, 2, 4)

    End Function
    ''' <summary>
    ''' Returns True both when the error is logged and when it was already logged before. Returns
    ''' False only if logging itself throws.
    ''' </summary>
    Public Shared Function LogErrorOnce(sSource As String, sMsg As String, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As Boolean
        Try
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
    ''' Each setting falls back in turn: first the debtor's own value, then the client default, then
    ''' a fixed method. The outputs are ByRef results, so any values passed in are overwritten.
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

            ' If an exception stops the method before the name lookup below, callers see "Not
            ' found".
            sDecribeOverallPricingMethod = "Not found"
            If typDebtor.ConsignmentPricingMethod <= 0 Then
                eOverallMethod = 0
            Else
                eOverallMethod = clsParamVar.GetEnum(typConnection, "CON_OVERALL_PRICING_METHOD", typDebtor.ConsignmentPricingMethod, ReturnTypes.NumField1, False)
            End If
            If eOverallMethod = 0 Then
                eOverallMethod = clsParamVar.GetEnum(typConnection, "CON_OVERALL_PRICING_METHOD", clsClientPreferences.GetClientPrefDefaultID("DEFAULT_PRICING_METHOD", typConnection), ReturnTypes.NumField1, False)
                ' NotFound is mapped to 0 so that the fixed default below still applies.
                If eOverallMethod = enumConOverallPricingMethod.NotFound Then
                    eOverallMethod = 0
                End If
            End If
            If eOverallMethod = 0 Then
                eOverallMethod = enumConOverallPricingMethod.BREAK_DOWN_EACH_LINE
            End If
            sDecribeOverallPricingMethod = clsParamVar.GetValue(typConnection, "CON_OVERALL_PRICING_METHOD", ReturnTypes.NumField1, eOverallMethod, ReturnTypes.Description, False, False)

            ' A missing or non-positive debtor setting falls back to ENTER_WEIGHT_BASIC_CHARGE.
            If typDebtor.WeightBasicChargeMethod <= 0 Then
                eBasicChargeMethod = 0
            Else
                eBasicChargeMethod = CInt(Val(clsParamVar.GetEnum(typConnection, "WEIGHT_BASIC_CHARGE_METHOD", typDebtor.WeightBasicChargeMethod, ReturnTypes.NumField1, False)))
            End If
            If eBasicChargeMethod = 0 Then
                eBasicChargeMethod = enumWeightBasicChargeMethod.ENTER_WEIGHT_BASIC_CHARGE
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Replacing both builders discards all notes from an earlier run, so call this before pricing
    ''' starts, not between steps.
    ''' </summary>
    Public Shared Sub InitialisePricingDescriptions(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            typConsignment.ExtraChargeCalcDescription = New Text.StringBuilder
            typConsignment.ConsignmentCalcDescription = New Text.StringBuilder
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Sub InitialisePricingLineDescriptions(ByRef typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, iLinenumber As Integer, ByRef typCommodityVar As clsCommodityVariables, ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        Try
            Dim typConsignLineComChrgDtl As cls_ConsignmentLineCommodityChargeDetail
            Dim sQty As String = String.Empty

            With typConsignment.ConsignmentLines(iLinenumber)
                .CalcDescription = New Text.StringBuilder
                .CommodityDetailDesc = New Text.StringBuilder

                ' The line notes are filled only when the main pricing works line by line.
                ' Otherwise both builders stay empty.
                If clsTransportPricingInfo.DoesMainPricingCalculateEachLine(typConnection) = True Then
                    If .CommodityID > 0 Then
                        typConsignLineComChrgDtl = clsCommodityFunction.GetChargeableCommodity(.CommodityID, ._CommodityCode, typConnection, typCommodityVar)

                        ' The item count is used when it is positive; otherwise the pallet count
                        ' is used, even if it is zero.
                        If .Metrics.Items > 0 Then
                            sQty = FormQty(.Metrics.Items)
                        Else
                            sQty = FormQty(.Metrics.Pallets)
                        End If

                        .CommodityDetailDesc.AppendLine(String.Format("{0} of {1}", sQty, ._CommodityCode))
                        ' The extra line appears only when pricing uses a different commodity from
                        ' the one entered on the line.
                        If typConsignLineComChrgDtl.ChargeableCommodityID <> .CommodityID Then
                            .CommodityDetailDesc.AppendLine(String.Format("Charged as {0}", typConsignLineComChrgDtl.ChargeableCommodityCode))
                        End If
                    Else
                        ' Without a commodity, each metric is listed only when it is positive, so
                        ' a line with all zeros gets no detail text.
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
                    ' The dangerous-goods check compares the freight type's parameter value, not
                    ' its ID.
                    If CInt(Val(clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", ReturnTypes.ID, .FreightTypeID, ReturnTypes.NumField1, False, False))) = PricingParameters.FREIGHT_TYPE.Dangerous_Goods Then
                        .CommodityDetailDesc.AppendLine(String.Format("Dangerous Goods"))
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Shared Sub InsertSummaryGeographyDescription(typConsignment As LANTAVIA.Entities.cls_TMS_Consignment, typPrcCode As clsNewPricingCodeVariables, typConnection As LANTAVIA.Interfaces.IConnectionVars, bMultiplePrices As Boolean)
        Try
            Dim sFromCode As String = String.Empty
            Dim sToCode As String = String.Empty
            Dim lMatchID As Long
            Dim bFromMatched As Boolean = False
            Dim bToMatched As Boolean = False
            Dim sGeographyDetails As String = String.Empty

            ' Consignment order is the least obvious rule here: the zone lines replace any earlier
            ' text, the area line is appended, and the result goes in front of notes already
            ' written.
            If typPrcCode.Contains(enumPricingTableType.ZONES_NA) = True Then
                If typPrcCode.LastPricingSearch IsNot Nothing Then
                    ' A charge-zone match counts only for a positive table ID that equals the
                    ' consignment's ChargeZoneID, or for any positive ID when the reciprocal
                    ' charge zone is in use. Either way, both ends are marked as matched.
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.ZONES_NA, typPrcCode.LastPricingSearch, lMatchID) = True AndAlso ((typPrcCode.UsingReciprocalChargeZone = True Or lMatchID = typConsignment.ChargeZoneID) And lMatchID > 0) Then
                        bFromMatched = True
                        bToMatched = True
                    End If
                    ' Zone codes and descriptions are filled from the charge zone only when the
                    ' sender code is still empty, so values already set on typPrcCode are kept and
                    ' reused.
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
                ' An empty code gives a plain description, because every string contains "". If
                ' both are empty the part is "", and the line below then writes nothing.
                If typPrcCode.SenderDelZoneDesc.ToUpper.Contains(typPrcCode.SenderDelZoneCode.ToUpper) Then
                    ' If the description already holds the code, only the description is shown.
                    ' With code "SYD" and description "SYD Metro" the result is "SYD Metro"; with
                    ' description "Sydney" it is "SYD Sydney".
                    sFromCode = (typPrcCode.SenderDelZoneDesc)
                Else
                    sFromCode = String.Format("{0} {1}", typPrcCode.SenderDelZoneCode, typPrcCode.SenderDelZoneDesc)
                End If
                If typPrcCode.ReceiverDelZoneDesc.ToUpper.Contains(typPrcCode.ReceiverDelZoneCode.ToUpper) Then
                    sToCode = (typPrcCode.ReceiverDelZoneDesc)
                Else
                    sToCode = String.Format("{0} {1}", typPrcCode.ReceiverDelZoneCode, typPrcCode.ReceiverDelZoneDesc)
                End If
                If bFromMatched = True And bToMatched = True And sFromCode <> "" And sToCode <> "" Then
                    sGeographyDetails = String.Format("From Zone {0} to Zone {1} (matched)", sFromCode, sToCode)
                ElseIf sFromCode <> "" And sToCode <> "" Then
                    sGeographyDetails = String.Format("From Zone {0} to Zone {1} (unmatched)", sFromCode, sToCode)
                End If
            End If

            ' The flags are not reset here, so a charge-zone match from the section above still
            ' counts as matched.
            If typPrcCode.Contains(enumPricingTableType.FromZone) = True And typPrcCode.Contains(enumPricingTableType.ToZone) = True Then
                If typPrcCode.LastPricingSearch IsNot Nothing Then
                    If typPrcCode.GetMatchedTableID(enumPricingTableType.FromZone, typPrcCode.LastPricingSearch, lMatchID) = True Then
                        ' A match on either end of the consignment sets the flag, so prices stored
                        ' for the reverse direction still read as matched.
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

            If typPrcCode.Contains(enumPricingTableType.SenderArea) = True And typPrcCode.Contains(enumPricingTableType.ReceiverArea) = True Then
                ' Area matching starts fresh, so a zone match cannot mark the areas as matched.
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
                ' Unmatched areas add nothing, unlike zones.
                If bFromMatched And bToMatched Then
                    If sGeographyDetails <> "" Then
                        sGeographyDetails &= vbNewLine
                    End If
                    sGeographyDetails &= String.Format("From Area {0} to Area {1}", sFromCode, sToCode)
                End If
            End If

            If sGeographyDetails <> "" Then
                ' When several prices apply, each summary is headed with its pricing code so the
                ' blocks can be told apart.
                If bMultiplePrices Then
                    sGeographyDetails = "***" & typPrcCode.DescribePricingCode & vbNewLine & sGeographyDetails
                End If
                ' Inserting at position 0 puts the summary ahead of the calculation notes that are
                ' already in the builder.
                typConsignment.ConsignmentCalcDescription.Insert(0, sGeographyDetails & vbNewLine)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
