' Prices a customer order by handing it to a clsWarehouseMainPricing built on the stored
' connection, after checking that both the connection and the order are set. Any failure is
' reported through the connection's chlHandler, when one exists, and is then rethrown, so callers
' get an exception rather than a False result. The connection comes from the constructor and may
' be replaced through the write-only Connection property before Calculate runs. The Dispose
' members only record that disposal happened.
Imports LANTAVIA.Interfaces
Public Class CustomerOrder
    Implements ICustomerOrderPricingInterface, IDisposable

    Private _typConnection As IConnectionVars

    Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub


#Region "Properties"
    Public WriteOnly Property Connection() As IConnectionVars Implements ICustomerOrderPricingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property

#End Region
#Region "Functions"
    ''' <summary>
    ''' Returns whatever the pricing engine returns, and passes the order on to
    ''' clsWarehouseMainPricing.Calculate by reference.
    ''' </summary>
    Public Function Calculate(ByRef typCustomerOrder As LANTAVIA.Entities.cls_CustomerOrder) As Boolean Implements ICustomerOrderPricingInterface.Calculate
        Dim bReturn As Boolean = False

        Try
            If (Not _typConnection Is Nothing) Then
                If (Not typCustomerOrder Is Nothing) Then
                    Dim typWMSPricing As New clsWarehouseMainPricing(_typConnection)
                    If (Not typWMSPricing Is Nothing) Then

                        bReturn = typWMSPricing.Calculate(typCustomerOrder)
                    Else
                        Throw New Exception("typWMSPricing is Nothing in CustomerOrder.Calculate")
                    End If

                Else
                    Throw New Exception("typCustomerOrder is Nothing in CustomerOrder.Calculate")
                End If
            Else
                Throw New Exception("_typConnection is Nothing in CustomerOrder.Calculate")
            End If


        Catch ex As Exception
            ' The connection and its handler are checked again here because this block also runs
            ' when the connection itself was Nothing.
            If (Not _typConnection Is Nothing) Then
                If (Not _typConnection.chlHandler Is Nothing) Then
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.ToString, MsgBoxStyle.Critical)
                End If
            End If
            ' Rethrowing keeps the original stack trace, so Return bReturn is reached only when
            ' pricing completed without an error.
            Throw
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
