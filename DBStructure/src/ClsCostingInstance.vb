' Hands out pricing and costing engines built by clsDynamicPricing, storing each engine in a
' shared field the first time a build succeeds. The getters use three patterns.
' GetConsignmentCosting caches behind a flag and returns the stored engine once it exists.
' IMS_GetPrice, SupplierProductPricing and MicroLabTestPricing cache behind a Nothing check.
' WMS_ServiceRate, StockOrder, CustomerOrder, GetTransportCosting and GetInventoryCosting store
' the first engine and build a fresh one for each later call. A factory result of Nothing leaves
' the cache empty, so the next call tries again, and any exception goes to the caller's handler
' before the getter returns whatever the shared field holds.
Imports CentralHandlerLibrary.clsHandlerBase
Imports LANTAVIA.Interfaces

''' <summary>
''' Engines are held in shared fields, so one instance of each is built through clsDynamicPricing
''' and reused for the whole process. The getters that would have to switch a reused engine to the
''' caller's connection build each later caller an engine of its own instead.
''' </summary>
Public Class clsCostingInstance

    ''' <summary>
    ''' Engine cache with one field per getter. Each field is written only by its own getter and
    ''' only while no engine is stored. No code clears it, so an engine once stored stays for the
    ''' life of the process.
    ''' </summary>
    Private Shared _typConsignment As clsConsignmentPricing
    Private Shared _typWMS_ServiceRate As WMS_ServiceRate_Pricing
    Private Shared _typIMS_Pricing As Inventory_Pricing
    Private Shared _typSupplierProductPricing As SupplierProductPricing
    Private Shared _typMicroLabTestPricing As MicroLabTestPricing
    Private Shared _typStockOrder As StockOrder
    Private Shared _typCustomerOrderCosting As CustomerOrderCosting
    Private Shared _typTransportCosting As Transport_Costing
    Private Shared _typInventoryCosting As Inventory_Costing

    ''' <summary>
    ''' Each flag turns True only when its factory call returns a non-Nothing engine, and while it
    ''' is False every call retries the factory. The IMS, supplier product and lab test engines have
    ''' no flag and test their field for Nothing instead.
    ''' </summary>
    Private Shared _bInitialised_Consignment As Boolean = False
    Private Shared _bInitialised_WMSServiceRate As Boolean = False
    Private Shared _bInitialised_StockOrder As Boolean = False
    Private Shared _bInitialised_CustomerOrder As Boolean = False
    Private Shared _bInitialised_TransportCosting As Boolean = False
    Private Shared _bInitialised_InventoryCosting As Boolean = False



    ''' <summary>
    ''' The first call builds the engine on that caller's connection. Every later call returns the
    ''' same instance, whatever connection it passes.
    ''' </summary>
    Public Shared Function GetConsignmentCosting(ByVal typConnection As IConnectionVars) As clsConsignmentPricing

        Try
            If _bInitialised_Consignment = False Then
                _typConsignment = clsDynamicPricing.GetDynamicPricing_Consignment(typConnection)
                ' A Nothing result keeps the flag False, so the next call retries the build rather
                ' than caching a missing engine.
                If IsNothing(_typConsignment) Then
                    _bInitialised_Consignment = False
                Else
                    _bInitialised_Consignment = True
                End If
            End If

        Catch ex As Exception
            ' The exception is reported through the caller's handler, and execution falls through
            ' to return the shared field, which is Nothing if no build has yet succeeded.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typConsignment

    End Function

    ''' <summary>
    ''' This function has no As clause, so its result is typed as Object and callers must cast it or
    ''' late-bind it. The first successful caller receives the stored engine.
    ''' </summary>
    Friend Shared Function WMS_ServiceRate(ByVal typConnection As IConnectionVars)

        Try
            If _bInitialised_WMSServiceRate = False Then
                _typWMS_ServiceRate = clsDynamicPricing.GetDynamicPricing_WMS_ServiceRate_Pricing(typConnection)
                ' Only a non-Nothing result sets the flag, so a failed build is retried on the
                ' next call.
                If Not _typWMS_ServiceRate Is Nothing Then _bInitialised_WMSServiceRate = True
            Else
                ' Later callers each get their own engine built on their own connection, so the
                ' shared instance keeps the connection it was created with.
                Return clsDynamicPricing.GetDynamicPricing_WMS_ServiceRate_Pricing(typConnection)
            End If
        Catch ex As Exception
            ' If the factory throws on a later call, the catch falls through, and that caller
            ' receives the shared engine built on the first caller's connection. The other flagged
            ' getters below behave the same way.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typWMS_ServiceRate

    End Function
    Friend Shared Function IMS_GetPrice(ByVal typConnection As IConnectionVars) As Inventory_Pricing

        Try
            ' Caching rests on the Nothing check alone, so once a build succeeds every caller
            ' shares this engine and later connections are ignored.
            If _typIMS_Pricing Is Nothing Then
                _typIMS_Pricing = clsDynamicPricing.GetDynamicPricing_Inventory(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typIMS_Pricing

    End Function

    Friend Shared Function SupplierProductPricing(ByVal typConnection As IConnectionVars) As SupplierProductPricing

        Try
            ' Same Nothing-check caching as IMS_GetPrice: one shared engine for every caller once
            ' it is built.
            If _typSupplierProductPricing Is Nothing Then
                _typSupplierProductPricing = clsDynamicPricing.GetDynamicPricing_SupplierProductPricing(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typSupplierProductPricing

    End Function

    Friend Shared Function MicroLabTestPricing(ByVal typConnection As IConnectionVars) As MicroLabTestPricing

        Try
            ' Same Nothing-check caching: the first non-Nothing lab test engine is shared from
            ' then on.
            If _typMicroLabTestPricing Is Nothing Then
                _typMicroLabTestPricing = clsDynamicPricing.GetDynamicPricing_LabTestPricing(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typMicroLabTestPricing

    End Function

    ''' <summary>
    ''' Same split as WMS_ServiceRate: the first successful build is stored and returned, and after
    ''' that each call builds a separate engine from its own connection.
    ''' </summary>
    Friend Shared Function StockOrder(ByVal typConnection As IConnectionVars) As StockOrder

        Try
            If _bInitialised_StockOrder = False Then
                _typStockOrder = clsDynamicPricing.GetDynamicPricing_StockOrder(typConnection)
                If IsNothing(_typStockOrder) Then
                    _bInitialised_StockOrder = False
                Else
                    _bInitialised_StockOrder = True
                End If
            Else
                Return clsDynamicPricing.GetDynamicPricing_StockOrder(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typStockOrder
    End Function

    ''' <summary>
    ''' Same pattern for customer order costing: stored on the first success, built fresh for later
    ''' callers.
    ''' </summary>
    Public Shared Function CustomerOrder(ByVal typConnection As IConnectionVars) As CustomerOrderCosting

        Try
            If _bInitialised_CustomerOrder = False Then
                _typCustomerOrderCosting = clsDynamicPricing.GetDynamicPricing_CustomerOrderCosting(typConnection)
                If IsNothing(_typCustomerOrderCosting) Then
                    _bInitialised_CustomerOrder = False
                Else
                    _bInitialised_CustomerOrder = True
                End If
            Else
                Return clsDynamicPricing.GetDynamicPricing_CustomerOrderCosting(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typCustomerOrderCosting
    End Function

    ''' <summary>
    ''' Same pattern, with the engine coming from the manifest costing factory.
    ''' </summary>
    Public Shared Function GetTransportCosting(ByVal typConnection As IConnectionVars) As Transport_Costing

        Try
            If _bInitialised_TransportCosting = False Then
                _typTransportCosting = clsDynamicPricing.GetDynamicCosting_Manifest(typConnection)
                If IsNothing(_typTransportCosting) Then
                    _bInitialised_TransportCosting = False
                Else
                    _bInitialised_TransportCosting = True
                End If
            Else
                Return clsDynamicPricing.GetDynamicCosting_Manifest(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typTransportCosting

    End Function

    ''' <summary>
    ''' Same pattern for inventory costing: stored on the first success, built fresh for later
    ''' callers.
    ''' </summary>
    Public Shared Function GetInventoryCosting(ByVal typConnection As IConnectionVars) As Inventory_Costing

        Try
            If _bInitialised_InventoryCosting = False Then
                _typInventoryCosting = clsDynamicPricing.GetDynamicCosting_Inventory(typConnection)
                If IsNothing(_typInventoryCosting) Then
                    _bInitialised_InventoryCosting = False
                Else
                    _bInitialised_InventoryCosting = True
                End If
            Else
                Return clsDynamicPricing.GetDynamicCosting_Inventory(typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return _typInventoryCosting

    End Function

End Class
