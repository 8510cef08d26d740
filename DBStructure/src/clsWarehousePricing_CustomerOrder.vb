Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' Prices a customer order in place, as clsWarehousePricing_StockOrder does a stock order: each
''' extra charge that is not manually overridden takes its rate from its own pricing code (the
''' service code's, _PricingCodeID) or else the document's, then the order's extra charge total,
''' tax and total are worked out (clsCustomerOrder.CalculateTotals). Customer order lines carry no
''' prices, so the subtotal stays as it is.
''' </summary>
Public Class clsWarehousePricing_CustomerOrder
    Implements ICustomerOrderPricingInterface

    Private _lPricingCodeID As Long = 0
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Private _typPricingDefaults As clsDefaultValueVar
    Private _typCustomerOrderDefault As clsDefaultValueVar

    Public WriteOnly Property Connection() As IConnectionVars Implements ICustomerOrderPricingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property

    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            _lPricingCodeID = lPricingCodeID
            _typPricingDefaults = New clsDefaultValueVar(typConnection, "PRICING")
            _typCustomerOrderDefault = New clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The order is changed in place. False for a zero pricing code (reported), a missing order, a pricing
    ''' code that fails to load, a charge with no rate where REQUIRE_EXTRA_CHARGE_RATE is set, or
    ''' an exception; True without touching anything when document pricing is disabled.
    ''' </summary>
    Public Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean Implements ICustomerOrderPricingInterface.Calculate
        Calculate = False
        Try
            If _lPricingCodeID = 0 Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "The order is not priced: no warehouse pricing code SR (PRICING_CODE) is set up.", MsgBoxStyle.Exclamation)
                Exit Function
            End If
            If typCustomerOrder Is Nothing Then Exit Function

            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", EnumReturnValue.eValue)) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.eYes, ReturnTypes.ID)) Then
                Calculate = True
                Exit Function
            End If

            Dim typPricing As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            If typPricing Is Nothing Then Exit Function

            Calculate = True
            Dim decTotalExtraCharges As Decimal = 0
            If typCustomerOrder.CustomerOrderExtraCharges Is Nothing Then typCustomerOrder.CustomerOrderExtraCharges = {}

            For Each typCharge As cls_CustomerOrderExtraCharges In typCustomerOrder.CustomerOrderExtraCharges
                If typCharge.ManualOverride <> YesNoType.eYes Then
                    Dim typPricingFound As clsNewPricingCodeVariables = typPricing
                    If typCharge._PricingCodeID > 0 Then
                        typPricingFound = clsPricingCode.GetPricingCodeVars(typCharge._PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
                        If typPricingFound Is Nothing Then typPricingFound = typPricing
                    End If

                    Dim typPricingResult As cls_PricingSearch = typPricingFound.AssignValuesToPricingCode(typCustomerOrder, 0)
                    typPricingFound.SetPricingTableID(enumPricingTableType.ProductGroup, typCharge.ProductGroupID)
                    typPricingFound.SetPricingTableID(enumPricingTableType.ChargingUOM, typCharge.ChargeUOMID)
                    typPricingFound.SetPricingTableID(enumPricingTableType.ChargeType, typCharge.ChargeID)
                    typPricingResult.SearchQuantity = typCharge.ChargeQuantity
                    typPricingFound.AssignToPricingSearch(typPricingResult, typCustomerOrder.OrderDate, enumPricingTableType.None)

                    If typPricingFound.SearchPricingValues(typPricingResult, False, False, False) = TrueFalseErrorType.True Then
                        typCharge.ChargeRate = typPricingResult.VariableValue
                        typCharge.ChargeTotal = typPricingResult.SearchQuantity * typPricingResult.VariableValue
                        typCharge.ChargeTotal = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typCharge.ChargeTotal, "Currency"), -1)
                    ElseIf _typCustomerOrderDefault.GetValue_DefaultValue("REQUIRE_EXTRA_CHARGE_RATE") = clsYesNoVar.Yes(_typConnection) Then
                        Calculate = False
                    End If
                End If
                ' Manually overridden charges keep their values but still count toward the total.
                typCharge.Tax = gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(typCharge.ChargeTotal * (typCharge.TaxRate / 100), "Currency"), -1)
                decTotalExtraCharges += typCharge.ChargeTotal
            Next

            If Not clsCustomerOrder.CalculateTotals(typCustomerOrder, typCustomerOrder.SubTotal, decTotalExtraCharges, _typConnection) Then Calculate = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Calculate = False
        End Try
    End Function

End Class
