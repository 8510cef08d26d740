''' <summary>
''' The built-in inventory costing module that clsDynamicPricing.GetDynamicCosting_Inventory builds when no pricing library supplies an INVENTORY_COSTING type. clsCostingInstance keeps the first one and builds each later caller one on its own connection.
''' </summary>
Public Class Inventory_Costing

    Private _typConnection As IConnectionVars

    Public WriteOnly Property Connection() As IConnectionVars
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

End Class
