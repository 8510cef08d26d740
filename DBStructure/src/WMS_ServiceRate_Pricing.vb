''' <summary>
''' The built-in warehouse service rate pricing module that clsDynamicPricing.GetDynamicPricing_WMS_ServiceRate_Pricing builds when no pricing library supplies its type. clsCostingInstance keeps the first one and builds each later caller one on its own connection.
''' </summary>
Public Class WMS_ServiceRate_Pricing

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
