' Prices a stock order through the same clsWarehouseMainPricing engine that CustomerOrder uses,
' built fresh on each call from the stored connection. Errors are caught, reported through the
' connection's chlHandler and turned into a False result rather than rethrown. A connection set
' later through the Connection property replaces the one given to the constructor.
Imports LANTAVIA.Interfaces

Public Class StockOrder
    Implements IStockOrderPricingInterface, IDisposable

    Private _typConnection As IConnectionVars
    Public WriteOnly Property Connection() As IConnectionVars Implements IStockOrderPricingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property
    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)
        _typConnection = typConnection
    End Sub
#Region "Functions"
    ''' <summary>
    ''' The stock order is handed to clsWarehouseMainPricing.Calculate, and its result is returned
    ''' unchanged on success. On any error bReturn stays False.
    ''' </summary>
    Public Function Calculate(ByRef typStockOrder As LANTAVIA.Entities.cls_StockOrder) As Boolean Implements IStockOrderPricingInterface.Calculate
        Dim bReturn As Boolean = False
        Try
            Dim typWMSPricing As New clsWarehouseMainPricing(_typConnection)
            bReturn = typWMSPricing.Calculate(typStockOrder)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
