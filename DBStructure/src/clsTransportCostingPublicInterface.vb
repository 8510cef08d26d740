''' <summary>
''' The costs a transport costing run hands back to its caller (clsTransportMainCosting).
''' </summary>
Public Interface clsTransportCostingPublicInterface
    Property CarrierCost As Decimal
    Property OnforwardingCost As Decimal
End Interface
