' Two classes put a switch and a dispatch in front of warehouse order pricing. Each constructor
' reads a main pricing code ID from the PRICING_CODE parameter, using code "TSR" for costing and
' "SR" for pricing, and loads the PRICING default values. Each Calculate call first compares the
' DISABLE_DOCUMENT_PRICING default with the Yes ID. On a match it returns True without touching
' the order; otherwise it builds a worker for the order type from that code ID and connection and
' returns the worker's result. Only the customer-order pricing path rethrows errors; the other
' three log them and return False.
Imports LANTAVIA.Entities

Public Class clsWarehouseMainCosting
    Implements ICustomerOrderCostingInterface
    Implements IStockOrderCostingInterface

    ''' <summary>
    ''' Set once in the constructor. Val gives 0 when the looked-up value is not numeric.
    ''' </summary>
    Private _lMainPricingCodeID As Long
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    ''' <summary>
    ''' Replacing the connection affects later Calculate calls, but the pricing code ID and defaults
    ''' stay those loaded through the constructor's connection.
    ''' </summary>
    Public WriteOnly Property Connection() As IConnectionVars Implements ICustomerOrderCostingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property
    Private _typPricingDefaults As clsDefaultValueVar


    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try

            _typConnection = typConnection
            ' Looks up the PRICING_CODE parameter whose code is "TSR" and takes its ID. The result
            ' goes through ToString and Val to become a number.
            _lMainPricingCodeID = Val(clsParamVar.GetValue(_typConnection, "PRICING_CODE", LANTAVIA.Enums.ReturnTypes.Code, "TSR", LANTAVIA.Enums.ReturnTypes.ID, False, False).ToString)

            _typPricingDefaults = New clsDefaultValueVar(_typConnection, "PRICING")

        Catch ex As Exception
            ' Logs the error, then rethrows with the original stack, so the caller gets no partly
            ' built object.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Throw
        End Try

    End Sub

    Public Overridable Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean Implements IStockOrderCostingInterface.Calculate
        ' This remains the result when an exception is caught below, because the catch logs it and
        ' does not rethrow.
        Calculate = False

        Try
            Dim typStockOrderCosting As IStockOrderPricingInterface = Nothing

            'Check that pricing has not been switched off

            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                ' Reached when the disable flag holds the same number as the Yes ID, for example
                ' both 1. The order is then reported as handled although nothing was priced.
                Calculate = True
                Exit Function
            End If

            ' A new worker is made on each call, so no pricing state carries over from one order
            ' to the next.
            typStockOrderCosting = New clsWarehousePricing_StockOrder(_lMainPricingCodeID, _typConnection)

            If Not typStockOrderCosting Is Nothing Then Calculate = typStockOrderCosting.Calculate(typStockOrder)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Unlike the stock-order overload, this one hands the order to the costing worker for customer
    ''' orders, not a pricing worker.
    ''' </summary>
    Public Overridable Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean Implements ICustomerOrderCostingInterface.Calculate

        Calculate = False

        Try
            Dim typCustomerOrderCosting As ICustomerOrderCostingInterface = Nothing


            'Check that pricing has not been switched off

            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                Calculate = True
                Exit Function
            End If

            typCustomerOrderCosting = New clsWarehouseCosting_CustomerOrder(_lMainPricingCodeID, _typConnection)

            If Not typCustomerOrderCosting Is Nothing Then Calculate = typCustomerOrderCosting.Calculate(typCustomerOrder)

        Catch ex As Exception
            ' Logs the error and falls through, so the function returns False.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

End Class

Public Class clsWarehouseMainPricing
    Implements IStockOrderPricingInterface
    Implements ICustomerOrderPricingInterface

    Private _lMainPricingCodeID As Long
    Private _typConnection As LANTAVIA.Interfaces.IConnectionVars
    Public WriteOnly Property Connection() As IConnectionVars Implements IStockOrderPricingInterface.Connection, ICustomerOrderPricingInterface.Connection
        Set(ByVal value As IConnectionVars)
            _typConnection = value
        End Set
    End Property
    Private _typPricingDefaults As clsDefaultValueVar


    Public Sub New(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars)

        Try


            ' Failing here gives a named message instead of a null reference at the first lookup.
            ' Note that _typConnection is still unset when this throws.
            If typConnection Is Nothing THen
                Throw New Exception("typConnection is Nothing in clsWarehouseMainPricing.New")
            End If

                _typConnection = typConnection

                ' Same lookup as in the costing class, but with code "SR", so the two classes can
                ' resolve different pricing codes.
                _lMainPricingCodeID = Val(clsParamVar.GetValue(_typConnection, "PRICING_CODE", LANTAVIA.Enums.ReturnTypes.Code, "SR", LANTAVIA.Enums.ReturnTypes.ID, False, False).ToString)

                _typPricingDefaults = New clsDefaultValueVar(_typConnection, "PRICING")

            If _typPricingDefaults Is Nothing THen
                Throw New Exception("_typPricingDefaults is Nothing after initialization in clsWarehouseMainPricing.New")
            End If

        Catch ex As Exception
            ' Both checks are needed, because the null-connection throw above reaches this catch
            ' before _typConnection is assigned.
            If _typConnection IsNot Nothing AndAlso _typConnection.chlHandler IsNot Nothing THen
                ' Passes the full exception text, including the stack trace, rather than the
                ' exception object.
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.ToString, MsgBoxStyle.Critical)
            End If
            Throw
        End Try

    End Sub

    Public Overridable Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean Implements IStockOrderPricingInterface.Calculate

        Calculate = False

        Try
            Dim typStockOrderPricing As IStockOrderPricingInterface = Nothing

            ' Reloads the defaults if they are missing, so the disable check below always has a
            ' source.
            If _typPricingDefaults Is Nothing Then _typPricingDefaults = New clsDefaultValueVar(_typConnection, "PRICING")

            If _typPricingDefaults Is Nothing Then
                Throw New Exception("_typPricingDefaults is still Nothing in clsWarehouseMainPricing.Calculate - ByRef typStockOrder As cls_StockOrder")
            End If

            'Check that pricing has not been switched off

            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                Calculate = True
                Exit Function
            End If


            typStockOrderPricing = New clsWarehousePricing_StockOrder(_lMainPricingCodeID, _typConnection)
            ' The worker changes the order passed ByRef, and its Boolean result becomes this
            ' function's result.
            If Not typStockOrderPricing Is Nothing Then Calculate = typStockOrderPricing.Calculate(typStockOrder)

        Catch ex As Exception
            ' Logs the error without rethrowing, so stock-order failures come back as False. The
            ' customer-order overload raises them instead.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    Public Overridable Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean Implements ICustomerOrderPricingInterface.Calculate


        Dim typCustomerOrderPricing As ICustomerOrderPricingInterface = Nothing

        Calculate = False

        Try

            ' These guards name the missing object before any lookup runs.
            If _typConnection Is Nothing THen
                Throw New Exception("_typConnection is Nothing in clsWarehouseMainPricing.Calculate - ByRef typCustomerOrder As cls_CustomerOrder")
            End If
            If typCustomerOrder Is Nothing THen
                Throw New Exception("typCustomerOrder is Nothing in clsWarehouseMainPricing.Calculate - ByRef typCustomerOrder As cls_CustomerOrder")
            End If

            If _typPricingDefaults Is Nothing Then _typPricingDefaults = New clsDefaultValueVar(_typConnection, "PRICING")

            If _typPricingDefaults Is Nothing Then
                Throw New Exception("_typPricingDefaults is still Nothing in clsWarehouseMainPricing.Calculate - ByRef typCustomerOrder As cls_CustomerOrder")
            End If

            'Check that pricing has not been switched off

            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", LANTAVIA.Enums.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, LANTAVIA.Enums.YesNoType.Yes, LANTAVIA.Enums.ReturnTypes.ID)) Then
                Calculate = True
                Exit Function
            End If

            ' A worker is built per call from the "SR" code ID and the current connection.
            typCustomerOrderPricing = New clsWarehousePricing_CustomerOrder(_lMainPricingCodeID, _typConnection)

            If typCustomerOrderPricing Is Nothing THen
                Throw New Exception("clsWarehousePricing_CustomerOrder returned Nothing")
            End If

            ' The order is passed ByRef, so changes the worker makes to it reach the caller.
            Calculate = typCustomerOrderpricing.Calculate(typCustomerOrder)

        Catch ex As Exception
            ' The error is logged only when a connection exists. It is then always rethrown, so
            ' callers of this overload see exceptions rather than False.
            If _typConnection IsNot Nothing THen
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.ToString, MsgBoxStyle.Critical)
            End If
            Throw
        End Try


    End Function

End Class
