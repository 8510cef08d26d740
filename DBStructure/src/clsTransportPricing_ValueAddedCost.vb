''' <summary>
''' The value added cost pricing model (IPC_VALUE_ADDED_COST): every consignment line is priced on
''' its own from the pricing code's price card, by its item count (pallets when it has no items):
''' quantity times the rate plus the fixed amount, at least the card's minimum. Tax and total
''' follow from the line totals and the extra charges.
''' </summary>
Public Class clsTransportPricing_ValueAddedCost
    Implements IConsignmentPricingInterface

    Protected _typConnection As IConnectionVars
    Protected _typPricingCode As clsNewPricingCodeVariables

    Public Sub New(ByVal lPricingCodeID As Long, ByVal typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
            _typPricingCode = clsPricingCode.GetPricingCodeVars(lPricingCodeID, typConnection.chlHandler, typConnection.prmParameters, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices each line that has no manual price; True when the consignment was priced (its
    ''' PricedOK tells whether every line found a price).
    ''' </summary>
    Public Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate
        Try
            If _typPricingCode Is Nothing OrElse typConsignment.ConsignmentLines Is Nothing Then Return False
            Dim decSubTotal As Decimal = 0
            typConsignment.PricedOK = YesNoType.Yes
            For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                Dim typLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(iLine)
                typLine.CalcDescription = New Text.StringBuilder
                If typLine.UseManualPrice = 1 Then
                    typLine.LineTotal = typLine.ManualPrice
                Else
                    Dim decQty As Decimal = If(typLine.Items > 0, typLine.Items, typLine.Pallets)
                    Dim typSearch As cls_PricingSearch = _typPricingCode.AssignValuesToPricingCode(typConsignment, iLine)
                    _typPricingCode.AssignToPricingSearch(typSearch, clsTransportPricingCommon.GetConsignmentPricingDate(typConsignment, _typConnection))
                    typSearch.SearchQuantity = decQty
                    If _typPricingCode.SearchPricingValues(typSearch) = TrueFalseErrorType.True Then
                        typLine.ChargeQuantity = decQty
                        typLine.ChargeRate = typSearch.VariableValue
                        typLine.ChargeFixedAmt = typSearch.FixedValue
                        typLine.MinChargeAmt = typSearch.MinimumValue
                        typLine.LineTotal = Math.Max(CDbl(decQty * typLine.ChargeRate + typLine.ChargeFixedAmt), CDbl(typLine.MinChargeAmt))
                        typLine.PricedOK = YesNoType.Yes
                        typLine.CalcDescription.AppendLine($"{decQty} @ {typLine.ChargeRate} + {typLine.ChargeFixedAmt} = {typLine.LineTotal}")
                    Else
                        typLine.LineTotal = 0
                        typLine.PricedOK = YesNoType.No
                        typLine.CalcDescription.AppendLine("* " & _typPricingCode.ExplainSearchFailure(typConsignment, typSearch))
                        typConsignment.PricedOK = YesNoType.No
                    End If
                End If
                typLine.LineTotal = gcmlFunction.RoundNumber(typLine.LineTotal, 2)
                decSubTotal += CDec(typLine.LineTotal)
            Next
            With typConsignment
                If .OverrideSubTotal <> YesNoType.Yes Then .SubTotal = decSubTotal
                Dim decTaxRate As Decimal = If(.Customer IsNot Nothing AndAlso .Customer.TaxExemptFlag = YesNoType.Yes, 0, clsTax.GetDefaultTaxRate(_typConnection))
                .Tax = gcmlFunction.RoundNumber((.SubTotal + .ExtraCharges) * decTaxRate / 100, -1)
                .Total = .SubTotal + .ExtraCharges + .Tax
            End With
            Return True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' A sales order carries no consignment lines to price, so it is left as it is.
    ''' </summary>
    Public Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate
        Return False
    End Function

    ''' <summary>
    ''' The cubic conversion of one line, from the general freight module of the pricing code.
    ''' </summary>
    Public Function GetCubicConversionUnit(ByRef typConsignment As cls_TMS_Consignment, ByVal lLineNumber As Long, ByVal typMainPricingCode As clsNewPricingCodeVariables) As Decimal Implements IConsignmentPricingInterface.GetCubicConversionUnit
        Dim typGeneralFreight As New clsTransportPricing_GeneralFreight(typMainPricingCode.prmPricingCode.ID, _typConnection)
        Return typGeneralFreight.GetCubicConversionUnit(typConsignment, lLineNumber, typMainPricingCode)
    End Function

End Class
