Imports LANTAVIA
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities
Imports LANTAVIA.Enums
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports ManageParameters
Imports Multilingual

#Region "Class that handles TMS pricing"

Public Class clsTransportMainPricing
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' This is the account's pricing model. Calculate for a consignment may replace it with the
    ''' charge type's model, and the replacement stays on this instance.
    ''' </summary>
    Private _eMasterPricingInUse As enumInternalPricingCode
    Private _lMainPricingCodeID As Long
    ''' <summary>
    ''' Shared by all instances. RoundExtraCharges loads these on first use and keeps them, so a
    ''' later change to the consignment default tax is not seen by this process.
    ''' </summary>
    Private Shared _typConsignmentDefaults As clsDefaultValueVar
    ''' <summary>
    ''' Shared by all instances but replaced by every constructor, so the latest instance's
    ''' connection decides the PRICING defaults everyone reads.
    ''' </summary>
    Private Shared _typPricingDefaults As clsDefaultValueVar
    Private Shared _lDefaultTaxID As Long
    Private Shared _decDefaultTaxRate As Decimal
    Private _typConnection As IConnectionVars
    ''' <summary>
    ''' Set by Calculate for a consignment so PopulateCostWeight reuses the same pricing object;
    ''' Nothing until then.
    ''' </summary>
    Private _objPricing As IConsignmentPricingInterface

    Public Sub New(typConnection As IConnectionVars)
        Try
            Me._typConnection = typConnection

            'get the pricing code that links with debtor
            Me._lMainPricingCodeID = clsTransportPricingInfo.GetMainPricingCode(Me._typConnection)
            ' Zero means no pricing code is linked to the debtor, so fall back to the general
            ' freight model and its code ID.
            If Me._lMainPricingCodeID = 0 Then
                Me._eMasterPricingInUse = enumInternalPricingCode.IPC_GENERAL
                Me._lMainPricingCodeID = clsPricingCode.GetPricingCodeID(Me._eMasterPricingInUse, typConnection)
            Else
                Me._eMasterPricingInUse = clsPricingCode.GetPricingCodeInternalEnum(Me._typConnection, Me._lMainPricingCodeID)
            End If

            _typPricingDefaults = New clsDefaultValueVar(Me._typConnection, "PRICING")

        Catch ex As Exception
            ' Errors are reported, not thrown. A failed lookup can leave the code ID and model
            ' unset, and Calculate then finds no pricing object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sales orders use only the account's model. There is no charge type override, and
    ''' IPC_UK_PARCELFORCE, IPC_DOOR2DOOR and IPC_AIRFREIGHT give no pricing object, so those
    ''' return False.
    ''' </summary>
    Public Overridable Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate
        Dim bReturn As Boolean
        Dim typPricingObject As IConsignmentPricingInterface = Nothing

        Try
            bReturn = False
            ' When DISABLE_TMS_PRICING equals the Yes ID, pricing is skipped but True is
            ' returned, so callers carry on as if it succeeded.
            If Val(_typPricingDefaults.GetValue("DISABLE_TMS_PRICING", enumReturnValue.RV_ID)) = Val(clsYesNoVar.GetValue(Me._typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                bReturn = True
                GoTo FunctionExit
            End If
            Select Case Me._eMasterPricingInUse
                Case enumInternalPricingCode.IPC_GENERAL,
                     enumInternalPricingCode.IPC_DHL                        'do not process a/c's that have opted out of the old pricing
                    typPricingObject = New clsTransportPricing_GeneralFreight(Me._lMainPricingCodeID, Me._typConnection)
                Case enumInternalPricingCode.IPC_VALUE_ADDED_COST       'BMSZA : 1103
                    'call new value added pricing module
                    typPricingObject = New clsTransportPricing_ValueAddedCost(Me._lMainPricingCodeID, Me._typConnection)
                Case enumInternalPricingCode.IPC_FUEL_DELIVERY       'BMSZA : 1103
                    typPricingObject = New clsTransportPricing_FuelDelivery(Me._typConnection)

            End Select
            ' Nothing here means the model has no sales order pricing, and bReturn stays
            ' False.
            If Not typPricingObject Is Nothing Then
                bReturn = typPricingObject.Calculate(typSalesOrder)
            End If

FunctionExit:
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Prices one consignment, then rebuilds line cost weights, total cost weight, extra
    ''' charges, tax and total. Returns False for Nothing, for no matching model, or on an error
    ''' before pricing; returns True when skipped.
    ''' </summary>
    Public Overridable Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate
        Dim bReturn As Boolean
        Dim typPricingObject As IConsignmentPricingInterface = Nothing
        Dim eFinStatus As eConsignFinStatus
        Dim decTotalWeight As Decimal
        Dim decTotalItems As Decimal
        Try
            bReturn = False
            If typConsignment Is Nothing Then GoTo FunctionExit
            If Val(_typPricingDefaults.GetValue("DISABLE_TMS_PRICING", enumReturnValue.RV_ID)) = Val(clsYesNoVar.GetValue(Me._typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                'Do not automatically re-price consignments on save if the TMS pricing module is disabled at the Client
                bReturn = True
                GoTo FunctionExit
            End If
            ' Invoiced, paid and invoiced-off consignments are left untouched and reported as
            ' success, so re-pricing here never changes amounts already billed.
            eFinStatus = CType(clsParamVar.GetEnum(Me._typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID, ReturnTypes.NumField1, False), eConsignFinStatus)
            Select Case eFinStatus
                Case eConsignFinStatus.CONSIGN_FIN_STATUS_INVOICED, eConsignFinStatus.CONSIGN_FIN_STATUS_PAID, eConsignFinStatus.CONSIGN_FIN_STATUS_INVOICED_OFF
                    bReturn = True
                    GoTo FunctionExit
            End Select

            'total the weight and items of the consignment lines
            For Each typTotalLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                ' Totals start from zero on each call. CInt rounds half to even, so 2.5 items
                ' becomes 2.
                decTotalWeight = CDec(decTotalWeight + typTotalLine.Weight)
                decTotalItems = decTotalItems + typTotalLine.Items
            Next
            typConsignment.TotalWeight = decTotalWeight
            typConsignment.TotalItems = CInt(decTotalItems)

            'find the object that deals with the object main pricing
            Dim eChargeTypePricingCodeEnum As enumInternalPricingCode
            ' A charge type pricing code overrides the account's model only if it maps to one
            ' of the listed models; otherwise the account's model stays. The override is
            ' written to the instance fields, so PopulateCostWeight and later calls on this
            ' instance use it too.
            If typConsignment._ChargeTypePricingCodeID > 0 Then
                eChargeTypePricingCodeEnum = clsPricingCode.GetPricingCodeInternalEnum(Me._typConnection, typConsignment._ChargeTypePricingCodeID)
                Select Case eChargeTypePricingCodeEnum
                    Case enumInternalPricingCode.IPC_GENERAL, enumInternalPricingCode.IPC_DHL, enumInternalPricingCode.IPC_FUEL_DELIVERY, enumInternalPricingCode.IPC_VALUE_ADDED_COST,
                         enumInternalPricingCode.IPC_UK_PARCELFORCE, enumInternalPricingCode.IPC_DOOR2DOOR, enumInternalPricingCode.IPC_AIRFREIGHT
                        'If there is a Charge Type Pricing Code attached, it must override the main pricing code lookup
                        Me._lMainPricingCodeID = typConsignment._ChargeTypePricingCodeID
                        Me._eMasterPricingInUse = clsPricingCode.GetPricingCodeInternalEnum(Me._typConnection, Me._lMainPricingCodeID)
                End Select
            End If

            Select Case Me._eMasterPricingInUse
                Case enumInternalPricingCode.IPC_DOOR2DOOR,
                      enumInternalPricingCode.IPC_GENERAL,
                      enumInternalPricingCode.IPC_DHL,
                      enumInternalPricingCode.IPC_UK_PARCELFORCE,
                      enumInternalPricingCode.IPC_AIRFREIGHT

                    'do not process a/c's that have opted out of the old pricing
                    typPricingObject = New clsTransportPricing_GeneralFreight(Me._lMainPricingCodeID, Me._typConnection)
                Case enumInternalPricingCode.IPC_VALUE_ADDED_COST       'BMSZA : 1103
                    'call new value added pricing module
                    typPricingObject = New clsTransportPricing_ValueAddedCost(Me._lMainPricingCodeID, Me._typConnection)
                Case enumInternalPricingCode.IPC_FUEL_DELIVERY       'BMSZA : 1103
                    typPricingObject = New clsTransportPricing_FuelDelivery(Me._typConnection)

            End Select
            ' The caches are cleared before each run so entries from an earlier consignment
            ' are not reused.
            If Not typPricingObject Is Nothing Then
                'BMSZA : 1103
                'store to member var, so GetCubicConversionUnit can be called
                Me._objPricing = typPricingObject
                'BMSZA : 1103
                'reset cache at start of pricing calculation
                Call clsTransportPricing_ExtraCharges_Cache.Reset()
                Call clsTransportPricing_ChargeZone_Cache.Reset()

                ' bReturn keeps this result. An error in the cost weight steps below is
                ' reported but does not turn it to False.
                bReturn = typPricingObject.Calculate(typConsignment)
            End If

            '***Populate the Line Cost Weight for passing to Fuel Surcharge PRICING
            Dim typLine As cls_TMS_ConsignmentLine
            Dim lChargeableCommodityID As Long
            Dim typCommodity As clsCommodityVariables
            Dim decTotalCostWeight As Decimal
            ' Cost weights are worked out even when no pricing object was found. IIf evaluates
            ' both branches, so a general freight object is always built here, and it is used
            ' only to read the cubic conversion unit when the model is not general freight.
            typCommodity = New clsCommodityVariables(Me._typConnection)

            'set the cost weight to use in calculations Calculate the Cubic Conversion Unit, that will be applied to 
            'Line cubic values, to create the chargeWeight

            'BMSZA : 1103
            Dim pricingLine As clsTransportPricing_GeneralFreight


            'for TMS General Freight pricing (ONLY), the correct method is to reference the
            'charging (commodity) pricing code entered against the line commodity.
            'Other versions of the pricing (i.e. ONLY invoicing code for door '8', that does not
            'specifically set a commodity, would need to be handled differently.
            pricingLine = CType(IIf(TypeOf typPricingObject Is clsTransportPricing_GeneralFreight, typPricingObject, New clsTransportPricing_GeneralFreight(Me._lMainPricingCodeID, _typConnection)), clsTransportPricing_GeneralFreight)

            'BMSZA : 1103 end

            For lLineCount As Long = 0 To typConsignment.ConsignmentLines.Count - 1
                ' Cost weight is the larger of actual weight and cubic weight, and a tie goes
                ' to cubic. If that is zero, the chargeable commodity's default weight is
                ' used, then Cubic times 250. Example: 120 actual and 0.5 cubic at a
                ' conversion unit of 250 gives a cubic weight of 125, so the cost weight is
                ' 125.
                typLine = typConsignment.ConsignmentLines(CInt(lLineCount))

                If _typPricingDefaults.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") <> clsYesNoVar.Yes(Me._typConnection) Then
                    'get cubic conversion unit
                    Dim decCubicConversionUnit As Decimal = pricingLine.GetCubicConversionUnit(typConsignment, lLineCount, pricingLine.PricingCodes(0))

                    'calculate cubic weight
                    Dim decCubicWeight As Decimal = New Decimal(typLine.Metrics.Cubic * decCubicConversionUnit)
                    ' This is recomputed only when ALWAYS_POPULATE_CUBIC_WEIGHT is not Yes;
                    ' otherwise the line's existing cubic weight is used as it stands. The
                    ' conversion unit comes from the first pricing code only.
                    typLine.CubicWeight = decCubicWeight
                End If

                'Determine the Cost Weight of the Actual and Cubic2 weights
                If typLine.Weight > CDbl(typLine.CubicWeight) Then
                    typLine.CostWeight = New Decimal(typLine.Weight)
                Else
                    typLine.CostWeight = typLine.CubicWeight
                End If

                'Get the Chargeable Commodity Code and default weight (from the commodities default values)
                If typLine.CostWeight = 0 And typLine.CommodityID > 0 Then
                    ' Only lines with a commodity get a default weight. A zero default leaves
                    ' cost weight at zero for the cubic fallback below.
                    lChargeableCommodityID = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, Me._typConnection, typCommodity)
                    'Get the default applied weight for each unit of the chargeableCommodity ID
                    typLine.CostWeight = clsParamVar.GetNumericValue(Me._typConnection, "COMMODITY", ReturnTypes.ID, lChargeableCommodityID, ReturnTypes.NumField1, False, False)
                End If

                'Ensure LineCost weight has a weight if INCLINE metrics were used for pricing product
                '=====================================================================================
                If typLine.CostWeight = 0 And typLine.Cubic <> 0 Then
                    'Use New weight default. Note default is set at 250
                    typLine.CostWeight = New Decimal(typLine.Cubic * 250)
                End If

                ' The sum uses each line's final cost weight, after all fallbacks.
                decTotalCostWeight = decTotalCostWeight + typLine.CostWeight

            Next

            ' Extra charges, tax and total are settled last so they use the SubTotal and extra
            ' charge lines as left by the pricing run.
            typConsignment.TotalCostWeight = decTotalCostWeight

            'rounding zero value subtotal when line expense applied to Consignment Total where EC line is unused
            Call RoundExtraCharges(typConsignment)

FunctionExit:
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Rounds each extra charge line, sums them into ExtraCharges, then sets Tax and Total.
    ''' Example: SubTotal 100, extras 20 and a rate of 15 give Tax 18 and Total 138 before
    ''' rounding.
    ''' </summary>
    Public Sub RoundExtraCharges(ByVal typConsignment As cls_TMS_Consignment)
        Dim decTotalValue As Decimal
        Dim decTaxRate As Decimal

        Try
            'DO NOT LOG - LOG TABLE LOCKED DURING PRICING PROCEDURE
            'load defaults if not available
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(Me._typConnection, "CONSIGNMENT")
                _lDefaultTaxID = CLng(Val(_typConsignmentDefaults.GetValue("CN_DEFAULT_TAX", enumReturnValue.RV_ID)))
                _decDefaultTaxRate = CDec(clsParamVar.GetClass(_typConnection, "TAX", _lDefaultTaxID, False).NumField1)
            End If
            ' A default tax ID of zero means none is set, so the tax module's default rate is
            ' used instead.
            If _lDefaultTaxID = 0 Then
                decTaxRate = clsTax.GetDefaultTaxRate(Me._typConnection)
            Else
                decTaxRate = _decDefaultTaxRate
            End If

            'NO TAX APPLIED WHERE CUSTOMER IS TAX EXEMPT
            If typConsignment.Customer.TaxExemptFlag = LANTAVIA.Enums.YesNoType.Yes Then
                decTaxRate = 0
            End If

            ' A missing array is replaced by an empty one, so ExtraCharges becomes zero
            ' instead of failing.
            If typConsignment.ExtraChargeLines Is Nothing Then
                typConsignment.ExtraChargeLines = New cls_TMS_ConsignmentExtraCharges() {}
            End If

            For lExtraCharge As Integer = 0 To typConsignment.ExtraChargeLines.Length - 1
                Dim typExtraCharge As cls_TMS_ConsignmentExtraCharges = typConsignment.ExtraChargeLines(lExtraCharge)
                'do line calculations
                typExtraCharge.Total = CDbl(Mod_GlobalVariables.gcmlFunction.RoundNumber(typExtraCharge.Total, -1))
                ' Summing the rounded line totals keeps ExtraCharges equal to the lines as
                ' stored.
                decTotalValue = CDec(decTotalValue + typExtraCharge.Total)
                typExtraCharge = Nothing
            Next

            With typConsignment
                ' Tax is charged on SubTotal plus extras and rounded before Total is built, so
                ' Total is the exact sum of the three stored figures.
                .ExtraCharges = decTotalValue

                'RECURSION ERROR PREVENTS CN TOTAL CALCULATION IN TMS PRICING
                'Remove subordinate calculations from CN properties that are recursive - these will error later during saving entries if included in pricing
                .Tax = Mod_GlobalVariables.gcmlFunction.RoundNumber((.SubTotal + .ExtraCharges) * (decTaxRate / 100), -1)
                .Total = CDec(.SubTotal + .ExtraCharges + .Tax)
            End With

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same cost weight rules as Calculate, without pricing or totals.
    ''' </summary>
    Public Sub PopulateCostWeight(ByVal typConsignment As cls_TMS_Consignment)
        Dim decCostWeight As Decimal
        Try
            Dim lChargeableCommodityID As Long
            Dim commodityVar As New clsCommodityVariables(Me._typConnection)

            'set the cost weight to use in calculations Calculate the Cubic Conversion Unit, that will be applied to 
            'Line cubic values, to create the chargeWeight
            Dim pricingLine As clsTransportPricing_GeneralFreight
            ' If no Calculate has run on this instance, the object is chosen from the current
            ' model. An unmatched model leaves it Nothing, and a general freight object is
            ' used below.
            If Me._objPricing Is Nothing Then
                Select Case Me._eMasterPricingInUse
                    Case enumInternalPricingCode.IPC_GENERAL,
                          enumInternalPricingCode.IPC_DHL, enumInternalPricingCode.IPC_UK_PARCELFORCE,
                          enumInternalPricingCode.IPC_DOOR2DOOR, enumInternalPricingCode.IPC_AIRFREIGHT
                        Me._objPricing = New clsTransportPricing_GeneralFreight(Me._lMainPricingCodeID, Me._typConnection)
                    Case enumInternalPricingCode.IPC_VALUE_ADDED_COST   'BMSZA : 1103
                        Me._objPricing = New clsTransportPricing_ValueAddedCost(Me._lMainPricingCodeID, Me._typConnection)
                    Case enumInternalPricingCode.IPC_FUEL_DELIVERY   'BMSZA : 1103
                        Me._objPricing = New clsTransportPricing_FuelDelivery(Me._typConnection)


                End Select
            End If
            'BMSZA 1103
            'Try to obtained a general freight cast
            If TypeOf Me._objPricing Is clsTransportPricing_GeneralFreight Then
                ' Models other than general freight still need a general freight object to
                ' read the cubic conversion unit.
                pricingLine = DirectCast(Me._objPricing, clsTransportPricing_GeneralFreight)
            Else
                'BMSZA 1103
                'Used to obtain Pricing Cubic per KG value, used to convert Cubic to Weight, still applies to Value Added Pricing
                pricingLine = New clsTransportPricing_GeneralFreight(Me._lMainPricingCodeID, Me._typConnection)

            End If

            For lLineCount As Long = 0 To typConsignment.ConsignmentLines.Count - 1
                Dim typLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(CInt(lLineCount))

                If _typPricingDefaults.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") <> clsYesNoVar.Yes(Me._typConnection) Then
                    'get cubic conversion unit
                    Dim decCubicConversionUnit As Decimal = pricingLine.GetCubicConversionUnit(typConsignment, lLineCount, pricingLine.PricingCodes(0))

                    'calculate cubic weight
                    Dim decCubicWeight As Decimal = New Decimal(typLine.Metrics.Cubic * decCubicConversionUnit)
                    typLine.CubicWeight = decCubicWeight
                End If

                'Determine the Cost Weight of the Actual and Cubic2 weights
                If typLine.Weight > CDbl(typLine.CubicWeight) Then
                    typLine.CostWeight = New Decimal(typLine.Weight)
                Else
                    typLine.CostWeight = typLine.CubicWeight
                End If

                'Get the Chargeable Commodity Code and default weight (from the commodities default values)
                If typLine.CostWeight = 0 And typLine.CommodityID > 0 Then
                    lChargeableCommodityID = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, Me._typConnection, commodityVar)
                    'Get the default applied weight for each unit of the chargeableCommodity ID
                    typLine.CostWeight = clsParamVar.GetNumericValue(Me._typConnection, "COMMODITY", ReturnTypes.ID, lChargeableCommodityID, ReturnTypes.NumField1, False, False)
                End If

                'Ensure LineCost weight has a weight if INCLINE metrics were used for pricing product
                '=====================================================================================
                If typLine.CostWeight = 0 And typLine.Cubic <> 0 Then
                    'Use New weight default. Note default is set at 250
                    typLine.CostWeight = New Decimal(typLine.Cubic * 250)
                End If

                decCostWeight = decCostWeight + typLine.CostWeight

            Next

            typConsignment.TotalCostWeight = decCostWeight

            'BINV-1
            'Line Wt. for each line is done in the function that calls this function.(e.g BeStatusChanged.ConsignmentAwaitingDelivery_StatusAfter
            'If that function is used again, then need to set the CostWeight used in the Fuel Suchage Pricing into the lines here.
            'Previously this fucntion was only called as part of INvoicing and Fuel Surcharage pricing was run. Then Line Wt was set in that pricing
            'but as now it is a different step, this must be done here.

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' The cubic conversion of one line, from the general freight module that prices with the
    ''' main pricing code.
    ''' </summary>
    Public Function GetCubicConversionUnit(ByRef typConsignment As cls_TMS_Consignment, ByVal lLineNumber As Long, ByVal typMainPricingCode As clsNewPricingCodeVariables) As Decimal Implements IConsignmentPricingInterface.GetCubicConversionUnit
        Try
            Dim typGeneralFreight As clsTransportPricing_GeneralFreight = TryCast(Me._objPricing, clsTransportPricing_GeneralFreight)
            If typGeneralFreight Is Nothing Then typGeneralFreight = New clsTransportPricing_GeneralFreight(Me._lMainPricingCodeID, Me._typConnection)
            Return typGeneralFreight.GetCubicConversionUnit(typConsignment, lLineNumber, typMainPricingCode)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
End Class

#End Region

#Region "TMS Pricing Structure and Function variables"

''' <summary>
''' Working totals and minimum charge settings carried through one pricing run.
''' </summary>
Public Class cls_TMSPricingCalculationVariables
    'pallets section
    Public TotalWeight As Decimal = 0.0
    Public TotalCubic As Decimal = 0.0
    Public TotalWeight_Commodity As Decimal = 0.0
    Public TotalCubic_Commodity As Decimal = 0.0
    Public TotalWeight_Onforwarding As Decimal = 0.0
    Public TotalCubic_Onforwarding As Decimal = 0.0
    Public TotalOverlengthItems As Decimal = 0.0
    Public TotalOverlengthCharges As Decimal = 0.0
    Public TotalDangerousGoodsWeight As Decimal = 0.0
    Public TotalDangerousGoodsCubic As Decimal = 0.0
    Public TotalCommodityPrice As Decimal = 0.0
    Public TotalWeightPrice As Decimal = 0.0
    ''OnForwarding Section
    Public TotalPalletCharges As Decimal = 0.0
    Public TotalCommodityPrice_Onforwarding As Decimal = 0.0
    Public dPalletExcessWeightThreshold As Decimal
    Public eBasicChargeMethod As enumWeightBasicChargeMethod
    Public bAnyWeightBasedItems As Boolean
    Public lstWeightBasedProducts As List(Of Long) = New List(Of Long)
    Public lstWeightBasedLines As List(Of Long) = New List(Of Long)
    Public AutoPricingChargeItem As Boolean = False

    Private _typDefPricing As clsDefaultValueVar = Nothing
    Private _bAlwaysAllowBasic As Boolean = False
    ''' <summary>
    ''' ALLOW_NONWEIGHT_BASIC_CHARGE is read on every call. When it is Yes the basic charge
    ''' always applies; otherwise it applies only if the run found weight-based items. Returns
    ''' False on error.
    ''' </summary>
    Public Function CanApplyBasicExtraCharge(typConnection As IConnectionVars) As Boolean
        Try
            If Me._typDefPricing Is Nothing Then
                Me._typDefPricing = New clsDefaultValueVar(typConnection, "PRICING")
            End If
            Me._bAlwaysAllowBasic = Me._typDefPricing.GetValue_DefaultValue("ALLOW_NONWEIGHT_BASIC_CHARGE") = clsYesNoVar.Yes(typConnection)
            If Me._bAlwaysAllowBasic Then
                Return True
            Else
                Return Me.bAnyWeightBasedItems
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' By auto-numbering Weight is 1 and Pallet is 2; ExtraCharge is fixed at 10.
    ''' </summary>
    Public Enum enumMinAppliesTo As Integer
        Product = 0
        Weight
        Pallet
        ExtraCharge = 10
    End Enum

    ''' <summary>
    ''' Setting this shares an already loaded PRICING defaults object, so
    ''' CanApplyBasicExtraCharge does not load its own.
    ''' </summary>
    Public Property PricingDefaultVar As clsDefaultValueVar
        Get
            Return Me._typDefPricing
        End Get
        Set(value As clsDefaultValueVar)
            Me._typDefPricing = value
        End Set
    End Property


    Public bApplyMinToWhole As Boolean = False
    Public decDocumentMinimum As Decimal = 0.0
    Public decAmountAddedToAchieveMinimum As Decimal = 0.0
    ''' <summary>
    ''' Starts at -1, which is outside any list index.
    ''' </summary>
    Public iMinAtLine As Integer = -1
    Public eMinAppliesTo As enumMinAppliesTo
    Public bApplyQtyToMinimum As Boolean = False
End Class

Public Class cls_TMSPricingLineChargeDetail
    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public TaxID As Long
    Public _ChargingByCubicWeight As Boolean = False
    Public _CommodityDetail As New Dictionary(Of Integer, cls_ConsignmentLineCommodityChargeDetail)                   '<ConsignmentLinePalletID,ChargeDetail>
    Public _ExtraChargeDetails As New Dictionary(Of Long, Dictionary(Of Integer, cls_ConsignmentLineCommodityChargeDetail))  '<ExtraChargeID, Dictionary(of ConsignmentLinePalletID,ChargeDetail>)

    ''' <summary>
    ''' TaxID starts at the default tax and stays zero if the lookup fails.
    ''' </summary>
    Public Sub New(typConnection As IConnectionVars)
        Try
            Me.TaxID = clsTax.GetDefaultTaxID(typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
End Class

Public Class cls_ConsignmentLineCommodityChargeDetail
    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public ChargeQty As Decimal
    Public LineTotal As Decimal
    Public ChargeableCommodityID As Long
    Public ChargeableCommodityCode As String
    Public ChargedAsPallet As Boolean = False
    Public CubicConversionUnit As Decimal
    Public ChargedWeight As Decimal
    ''' <summary>
    ''' MemberwiseClone gives an independent copy here, since every field is a value type or a
    ''' string.
    ''' </summary>
    Public Function Clone() As cls_ConsignmentLineCommodityChargeDetail

        Return DirectCast(Me.MemberwiseClone(), cls_ConsignmentLineCommodityChargeDetail)

    End Function

End Class

#End Region
