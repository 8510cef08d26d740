' Finds the extra-charge pricing codes that apply to a consignment or a customer order, and
' explains which criteria a failed pricing search used. Each search first copies the source
' record's values into the shared _dicAllTableValues dictionary, one value per pricing table. It
' then adjusts the per-table search settings and asks GetExtraChargePricingHeaders for matching
' code IDs. Each distinct ID is then loaded as its own clsNewPricingCodeVariables.
' ExplainSearchFailure reads the same table list to build a readable "caption = value" summary.
' Search defaults are loaded once and cached on the instance.
#Region "Imports"

Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports Parameters

#End Region

Partial Public Class clsNewPricingCodeVariables
    Implements INewPricingCodeVariables
    Implements IPricingCode

#Region "Variables"

#End Region

#Region "Load Extra Charge Pricing Codes"

    ''' <summary>
    ''' Only the ExtraCharge entry is written; every other table value is left as it was. An index
    ''' past the last charge line stores 0 instead of throwing. For example, with two lines, index 2
    ''' gives 0 and index 1 gives the second line's ChargeID.
    ''' </summary>
    Private Sub AssignPricingTableExtraChargeValues(typConsignment As cls_TMS_Consignment, Optional lChargeLineIndex As Long = 0)

        Try

            ' The keys are copied to a list first, so that writing values into the dictionary does
            ' not disturb the loop's enumeration.
            For Each table In _dicAllTableValues.Keys.ToList

                If table = enumPricingTableType.ExtraCharge Then

                    If lChargeLineIndex < typConsignment.ExtraChargeLines.Length Then
                        _dicAllTableValues(table) = typConsignment.ExtraChargeLines(lChargeLineIndex).ChargeID
                    Else
                        _dicAllTableValues(table) = 0
                    End If

                End If

            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the consignment's area, zone, depot and debtor IDs into this instance. The Original*
    ''' copies keep the consignment's own values next to the working ones. For each of the six
    ''' location kinds, the code and description are taken only when the matching ID is above zero.
    ''' Otherwise the code is blanked and the description is set to a "not found" text, and
    ''' processing goes on.
    ''' </summary>
    Private Sub AssignDeliveryAreaVariables(typConsignment As cls_TMS_Consignment)

        Try

            SenderAreaID = typConsignment.SenderAreaID
            ReceiverAreaID = typConsignment.ReceiverAreaID
            DebtorID = typConsignment.DebtorID
            OriginalChargeZoneID = typConsignment.ChargeZoneID

            OriginalFromDelZoneID = typConsignment._FromDeliveryZoneID
            OriginalToDelZoneID = typConsignment._ToDeliveryZoneID

            ' The same sender and receiver area IDs feed both SenderAreaID/ReceiverAreaID above
            ' and these Original* copies.
            OriginalFromAreaID = typConsignment.SenderAreaID
            OriginalToAreaID = typConsignment.ReceiverAreaID

            OriginalFromDepotID = typConsignment.PickupDepotID
            OriginalToDepotID = typConsignment.DeliveryDepotID

            If typConsignment.PickupDepotID > 0 Then
                FromDepotCode = typConsignment._FromDepotCode
                FromDepotDesc = typConsignment._FromDepotDesc
            Else
                FromDepotCode = ""
                FromDepotDesc = "* Sender Depot not found"
                ' Continue on as not all types need a Depot
            End If

            If typConsignment.DeliveryDepotID > 0 Then
                ToDepotCode = typConsignment._ToDepotCode
                ToDepotDesc = typConsignment._ToDepotDesc
            Else
                ToDepotCode = ""
                ToDepotDesc = "* Receiver Depot not found"
                ' Continue on as not all types need a Depot
            End If

            If typConsignment.SenderAreaID > 0 Then
                FromAreaCode = typConsignment._SenderAreaCode
                FromAreaDesc = typConsignment._SenderAreaDescription
            Else
                FromAreaCode = ""
                FromAreaDesc = "* Sender Area not found"
                ' Continue on as not all types need an area
            End If

            If typConsignment.ReceiverAreaID > 0 Then
                ToAreaCode = typConsignment._ReceiverAreaCode
                ToAreaDesc = typConsignment._ReceiverAreaDescription
            Else
                ToAreaCode = ""
                ToAreaDesc = "* Receiver Area not found"
                ' Continue on as not all types need an area
            End If

            ' Delivery zones follow the same ID-above-zero rule as depots and areas, but a missing
            ' zone still lets the method carry on.
            If typConsignment._FromDeliveryZoneID > 0 Then
                SenderDelZoneCode = typConsignment._FromDeliveryZoneCode
                SenderDelZoneDesc = typConsignment._FromDeliveryZoneDesc
            Else
                SenderDelZoneCode = ""
                SenderDelZoneDesc = "* Sender Delivery Zone not found"
            End If

            If typConsignment._ToDeliveryZoneID > 0 Then
                ReceiverDelZoneCode = typConsignment._ToDeliveryZoneCode
                ReceiverDelZoneDesc = typConsignment._ToDeliveryZoneDesc
            Else
                ReceiverDelZoneCode = ""
                ReceiverDelZoneDesc = "* Receiver Delivery Zone not found"
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the search from the consignment and resolves the reciprocal zone, area and depot
    ''' values. It then runs the extra-charge header search under temporary search settings. Those
    ''' settings are always put back in Finally, even after an error. The result holds one entry per
    ''' distinct pricing code ID. If the search returns Nothing, or an error is handled part-way,
    ''' the list holds whatever was added by then, possibly nothing.
    ''' </summary>
    Public Function LoadAllExtraChargePricingCodes(typConsignment As cls_TMS_Consignment, lstAllChargeableProductIDs As List(Of Long), Optional IncludeNonSpecific As Boolean = True) As List(Of clsNewPricingCodeVariables) Implements INewPricingCodeVariables.LoadAllExtraChargePricingCodes

        Dim lstExtraChargeCodes As New List(Of clsNewPricingCodeVariables)
        Dim oldSettings() As clsPricingEffectiveDate.EnumSearchSettings = Nothing

        Try

            Dim typPricingSearch As New cls_PricingSearch
            Dim lstPricingCodesIDs As List(Of Long)
            Dim bAddExtraCharge As Boolean = False
            Dim bIsTruckingMetCode As Boolean = False

            lstExtraChargeCodes.Clear()

            typPricingSearch = AssignValuesToPricingCode(typConsignment)

            ' The reciprocal lookups run after AssignValuesToPricingCode, so they work from the
            ' table values that call has just stored.
            GetReciprocalChargeZone()
            GetReciprocalDeliveryZones()
            GetReciprocalAreas()
            GetReciprocalDepots()

            ' The summed flag values are applied as one combined setting. The previous settings
            ' are returned and kept, so the Finally block can restore them.
            oldSettings = CType(SetPricingTableSearchSetting(1048576 + 2048 + 262144 + 4194304 + 8 + 32 + 512 + 131072), clsPricingEffectiveDate.EnumSearchSettings())

            ' ExtraCharge then gets its own setting, replacing the blanket value for that one
            ' table.
            SetPricingTableSearchSetting(enumPricingTableType.ExtraCharge, 8 + 2048 + 1048576 + 4194304)

            ' bIsTruckingMetCode is set only when the consignment's charge-type pricing code is
            ' this very code and its internal code is TubsCvrs_RM. The flag is passed negated as
            ' the fourth search argument.
            If typConsignment._ChargeTypePricingCodeID = prmPricingCode.ID Then
                If eInternalPricingEnum = enumInternalPricingCode.TubsCvrs_RM Then
                    bIsTruckingMetCode = True
                End If
            End If

            lstPricingCodesIDs = GetExtraChargePricingHeaders(typPricingSearch, lstAllChargeableProductIDs, eReciprocalTypes.FromTable, Not bIsTruckingMetCode, False, False, IncludeNonSpecific, 0)

            If lstPricingCodesIDs Is Nothing Then Exit Try

            ' Duplicates are dropped by a linear scan of the codes already loaded, so the first
            ' occurrence wins. For example, IDs {5, 7, 5} give two entries, for 5 and 7.
            For iLoop = 0 To lstPricingCodesIDs.Count - 1

                bAddExtraCharge = True

                For Each extraCharge In lstExtraChargeCodes
                    If extraCharge.prmPricingCode.ID = lstPricingCodesIDs(iLoop) Then
                        bAddExtraCharge = False
                    End If
                Next

                If bAddExtraCharge Then
                    ' Each new ID is loaded as a full pricing code object through the shared
                    ' connection's handler and parameters.
                    Dim tmpExtraCharge As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lstPricingCodesIDs.Item(iLoop), _typConnection.chlHandler, _typConnection.prmParameters, False)

                    lstExtraChargeCodes.Add(tmpExtraCharge)

                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            If oldSettings IsNot Nothing Then SetPricingTableSearchSetting(oldSettings)
        End Try

        Return lstExtraChargeCodes
    End Function

    ''' <summary>
    ''' Passes no exclusion list, so every table except the four skipped inside the main overload is
    ''' described.
    ''' </summary>
    Public Function ExplainSearchFailure(typConsignment As cls_TMS_Consignment, ByRef typInPricingSearch As cls_PricingSearch) As String _
    Implements IPricingCode.ExplainSearchFailure

        Dim lstExcludeTables As List(Of enumPricingTableType) = Nothing

        Return ExplainSearchFailure(typConsignment, typInPricingSearch, lstExcludeTables)
    End Function

    ''' <summary>
    ''' Wraps a single excluded table in a one-item list for the main overload.
    ''' </summary>
    Public Function ExplainSearchFailure(typConsignment As cls_TMS_Consignment, ByRef typInPricingSearch As cls_PricingSearch, eExcludeTable As enumPricingTableType) As String

        Dim lstExcludeTables As New List(Of enumPricingTableType)

        lstExcludeTables.Add(eExcludeTable)

        Return ExplainSearchFailure(typConsignment, typInPricingSearch, lstExcludeTables)

    End Function

    ''' <summary>
    ''' Joins a caption for each table in CodeTablesList, adding " = value" when the table has a
    ''' non-blank value code. Entries are separated by ", ", for example "Client = ABC, Warehouse =
    ''' W1, Principal". Tables in lstExcludeTables are left out, and a Nothing list excludes
    ''' nothing. If an error is handled mid-loop, the text built so far is returned.
    ''' </summary>
    Public Function ExplainSearchFailure(typConsignment As cls_TMS_Consignment, ByRef typInPricingSearch As cls_PricingSearch, ByRef lstExcludeTables As List(Of enumPricingTableType)) As String _
    Implements IPricingCode.ExplainSearchFailure

        Dim strEntireCriteria As String = ""

        Try

            For Each table In CodeTablesList

                If lstExcludeTables Is Nothing OrElse Not lstExcludeTables.Contains(table.TableTypeEnum) Then
                    Dim strValue As String = ""

                    Select Case table.TableTypeEnum
                        ' These four tables never appear in the explanation, whatever the
                        ' exclusion list says.
                        Case enumPricingTableType.PricingTable_ConsignmentOrderType, enumPricingTableType.PricingTable_JobType,
                             enumPricingTableType.PricingTable_DeliveryOrderType, enumPricingTableType.PricingTable_CalculationOrder
                            Continue For
                    End Select

                    strValue = GetTableValueCode(table, typConsignment)

                    ' A separator is added only after the first entry, so there is no leading
                    ' comma.
                    If strEntireCriteria <> "" Then strEntireCriteria &= ", "

                    strEntireCriteria &= GetDominantDisplayCaption(table)

                    If strValue <> "" Then strEntireCriteria &= " = " & strValue

                End If

            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ExplainSearchFailure = strEntireCriteria

    End Function

#End Region

#Region "LoadAll_Without_Chargesring"

    ''' <summary>
    ''' Fills each pricing-table value from the customer order. The three line-based tables
    ''' (ProductGroup, ChargingMethod, ChargingUnit) read the line at lOrderLineIndex. When the
    ''' order has no lines or the index is past the end, Exit Select leaves that table's previous
    ''' value untouched. ResetFeedbackCriteria still runs for every table, including those skipped
    ''' this way.
    ''' </summary>
    Private Sub AssignPricingTableValues(typCustomerOrder As cls_CustomerOrder, Optional lOrderLineIndex As Long = 0)

        Try

            For Each table In _dicAllTableValues.Keys.ToList

                Select Case table

                    Case enumPricingTableType.PricingTable_Client
                        _dicAllTableValues(table) = typCustomerOrder.CustomerID
                        ' Besides the customer itself, the customer's parent is recorded for the
                        ' Client table through AssignParentTableValue.
                        AssignParentTableValue(table, typCustomerOrder.Customer.ParentID)

                    Case enumPricingTableType.PricingTable_ConsignmentOrderType
                        _dicAllTableValues(table) = 0

                    Case enumPricingTableType.PricingTable_JobType
                        _dicAllTableValues(table) = 0

                    Case enumPricingTableType.PricingTable_ChargeMovement

                        ' When a reciprocal charge zone is in use, its ID replaces the order's own
                        ' charge zone.
                        If UsingReciprocalChargeZone Then
                            _dicAllTableValues(table) = ReciprocalChargeZoneID
                        Else
                            _dicAllTableValues(table) = typCustomerOrder.ChargeZoneID
                        End If

                    Case enumPricingTableType.PricingTable_ChargeTime
                        _dicAllTableValues(table) = 0

                    Case enumPricingTableType.PricingTable_Destination
                        _dicAllTableValues(table) = typCustomerOrder.DestinationID

                    Case enumPricingTableType.Principal
                        _dicAllTableValues(table) = typCustomerOrder.PrincipalID

                    Case enumPricingTableType.ProductGroup
                        If typCustomerOrder.CustomerOrderLines Is Nothing OrElse lOrderLineIndex >= typCustomerOrder.CustomerOrderLines.Count Then Exit Select
                        _dicAllTableValues(table) = typCustomerOrder.CustomerOrderLines(lOrderLineIndex)._ProductGroupID

                    Case enumPricingTableType.PricingTable_ProductSpecific
                        _dicAllTableValues(table) = 0

                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(table) = typCustomerOrder.WarehouseID
                        AssignParentTableValue(table, typCustomerOrder._ParentWarehouseID)

                    ' Total cubic is not stored directly. It is turned into a range parameter ID,
                    ' looked up by the principal's customer ID.
                    Case enumPricingTableType.TotalCubicRange
                        Dim dTotalCubic As Decimal = typCustomerOrder.GetTotalCubic

                        _dicAllTableValues(table) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, dTotalCubic, typCustomerOrder.Principal.CustomerID)

                    ' Total items are likewise mapped to a range parameter ID. This lookup also
                    ' takes the order's charge type.
                    Case enumPricingTableType.TotalItemRange
                        Dim typCustOrder As New clsCustomerOrder
                        Dim lTotalItems As Integer = clsCustomerOrder.GetTotalItems(typCustomerOrder, _typConnection)

                        _dicAllTableValues(table) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, lTotalItems, typCustomerOrder.Principal.CustomerID,
                                                                         typCustomerOrder.ChargeTypeID)

                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(table) = typCustomerOrder.ChargeTypeID

                    Case enumPricingTableType.PricingTable_ChargingMethod
                        If typCustomerOrder.CustomerOrderLines Is Nothing OrElse lOrderLineIndex >= typCustomerOrder.CustomerOrderLines.Count Then Exit Select
                        _dicAllTableValues(table) = typCustomerOrder.CustomerOrderLines(lOrderLineIndex).ChargingMethodID

                    Case enumPricingTableType.PricingTable_ChargingUnit
                        If typCustomerOrder.CustomerOrderLines Is Nothing OrElse lOrderLineIndex >= typCustomerOrder.CustomerOrderLines.Count Then Exit Select
                        _dicAllTableValues(table) = typCustomerOrder.CustomerOrderLines(lOrderLineIndex).ChargingUOMID

                    ' These tables are deliberately left with whatever values they already hold.
                    Case enumPricingTableType.PricingTable_DeliveryOrderType, enumPricingTableType.ExtraCharge,
                         enumPricingTableType.LoadType, enumPricingTableType.PricingTable_CalculationOrder

                End Select

                ResetFeedbackCriteria(table)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "Reset PricingCode Information"

    ''' <summary>
    ''' Stores the order's values in the table dictionary, then resets a new search for the order
    ''' date. The time part is dropped, so an order at 15:40 searches from midnight of that day. A
    ''' search object is returned even if an error was handled, and callers then get it in whatever
    ''' state it reached.
    ''' </summary>
    Public Function AssignValuesToPricingCode(typCustomerOrder As cls_CustomerOrder, Optional lOrderLineIndex As Long = 0) As cls_PricingSearch _
        Implements IPricingCode.AssignValuesToPricingCode
        Dim typOutPricingSearch As New cls_PricingSearch

        Try

            AssignPricingTableValues(typCustomerOrder, lOrderLineIndex)

            ResetPricingSearch(typOutPricingSearch, typCustomerOrder.OrderDate.Date)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typOutPricingSearch
    End Function

    ''' <summary>
    ''' Customer-order form of the extra-charge load. It first clears all table search settings to
    ''' 0. It then sets ExtraCharge as the consignment form does, and allows non-specific product
    ''' codes. Unlike the consignment form, it does no reciprocal lookups. Duplicate IDs are dropped
    ''' the same way, keeping the first occurrence.
    ''' </summary>
    Public Function LoadAllExtraChargePricingCodes(typCustomerOrder As cls_CustomerOrder, lstAllChargeableProductIDs As List(Of Long), Optional IncludeNonSpecific As Boolean = True) As List(Of clsNewPricingCodeVariables)

        Dim lstExtraChargeCodes As New List(Of clsNewPricingCodeVariables)

        Try

            Dim typPricingSearch As New cls_PricingSearch
            Dim lstPricingCodesIDs As List(Of Long)
            Dim bAddExtraCharge As Boolean = False

            lstExtraChargeCodes.Clear()

            typPricingSearch = AssignValuesToPricingCode(typCustomerOrder)

            SetPricingTableSearchSetting(CInt(0))

            SetPricingTableSearchSetting(enumPricingTableType.ExtraCharge, 8 + 2048 + 1048576 + 4194304)
            SetPricingTableSearchSetting(enumPricingTableType.PricingTable_ProductSpecific, EnumSearchSettings.AllowNonSpecific)

            ' The search arguments differ from the consignment form only in the fourth and fifth
            ' boolean flags.
            lstPricingCodesIDs = GetExtraChargePricingHeaders(typPricingSearch, lstAllChargeableProductIDs, eReciprocalTypes.FromTable, False, True, False, IncludeNonSpecific, 0)

            If lstPricingCodesIDs Is Nothing Then Exit Try

            For iLoop = 0 To lstPricingCodesIDs.Count - 1

                bAddExtraCharge = True

                For Each extraCharge In lstExtraChargeCodes
                    If extraCharge.prmPricingCode.ID = lstPricingCodesIDs(iLoop) Then
                        bAddExtraCharge = False
                    End If
                Next

                If bAddExtraCharge Then
                    Dim tmpExtraCharge As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lstPricingCodesIDs.Item(iLoop), _typConnection.chlHandler, _typConnection.prmParameters, False)

                    lstExtraChargeCodes.Add(tmpExtraCharge)

                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstExtraChargeCodes

    End Function

#End Region

#Region "Load Search Defaults"

    ''' <summary>
    ''' Loads SEARCH_DEFAULTS at most once per instance, because later calls return early once
    ''' _typSearchDefs is set.
    ''' </summary>
    Private Sub LoadSearchDefaults()

        Try

            If _typSearchDefs IsNot Nothing Then Exit Sub

            _typSearchDefs = New clsDefaultValueVar(_typConnection, "SEARCH_DEFAULTS")

            ' _bInvProductCodeDefault is True only when the stored DEFAULT_SEARCH_PRODUCT_CODE
            ' value equals the ID of the Yes option.
            _bInvProductCodeDefault = _typSearchDefs.GetValue_DefaultValue("DEFAULT_SEARCH_PRODUCT_CODE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Type_Yes, ReturnTypes.ID)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

End Class
