Imports LANTAVIA.Entities
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums

''' <summary>
''' Costs a customer order under the costing pricing code (clsWarehouseMainCosting's "TSR" code).
''' A customer order carries no cost fields of its own, so its costing is its charges worked out
''' from the costing code's rates, as the stock orders' costing is (through the warehouse pricing
''' routine, here clsWarehousePricing_CustomerOrder); the code holds no other costing rule.
''' </summary>
Public Class clsWarehouseCosting_CustomerOrder
    Implements ICustomerOrderCostingInterface

    Private _typConnection As IConnectionVars
    Private ReadOnly _typPricing As clsWarehousePricing_CustomerOrder

    Public WriteOnly Property Connection() As IConnectionVars Implements ICustomerOrderCostingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
            _typPricing.Connection = value
        End Set
    End Property

    Public Sub New(ByVal lCostingCodeID As Long, ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
        _typPricing = New clsWarehousePricing_CustomerOrder(lCostingCodeID, typConnection)
    End Sub

    ''' <summary>The order is changed in place; False when the costing code gives no result.</summary>
    Public Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean Implements ICustomerOrderCostingInterface.Calculate
        Return _typPricing.Calculate(typCustomerOrder)
    End Function

End Class
