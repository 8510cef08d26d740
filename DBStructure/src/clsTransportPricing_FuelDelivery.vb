''' <summary>
''' The fuel delivery pricing model (IPC_FUEL_DELIVERY): the lines are priced as in the value added
''' cost model, from the price card of the fuel delivery pricing code, by the quantity delivered.
''' </summary>
Public Class clsTransportPricing_FuelDelivery
    Inherits clsTransportPricing_ValueAddedCost

    Public Sub New(ByVal typConnection As IConnectionVars)
        MyBase.New(clsPricingCode.GetPricingCodeID(enumInternalPricingCode.IPC_FUEL_DELIVERY, typConnection), typConnection)
    End Sub

End Class
