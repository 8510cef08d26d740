' Holds a connection for price-list printing, and its constructor only stores that connection.
' Both PrintPriceList overloads return True without using any arguments, and being Overridable
' they let a derived class supply the printing.
Imports LANTAVIA.Interfaces

Public Class TransportPricingPrinting
    Private _typConnection As IConnectionVars
    Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try
            _typConnection = typConnection

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#Region "Routines"
    Public Overridable Function PrintPriceList(ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal bInclCommodityRates As Boolean) As Boolean
        Return True
    End Function
#End Region


    Public Overridable Function PrintPriceList() As Boolean
        Return True
    End Function
End Class
