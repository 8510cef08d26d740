' Keeps one shared instance per pricing kind for the whole process, created on first request
' through clsDynamicPricing and reused on later calls. Some accessors track creation with a
' Boolean flag and give the cached object the caller's handler or connection when it is reused.
' The others only test for Nothing and ignore later connections. A Nothing result from the factory
' is never treated as initialised, so the next call tries again.
Imports LANTAVIA.Interfaces
Public Class clsPricingInstance
   ''' <summary>
   ''' Cached instances shared by all callers, each built with the connection passed on its first
   ''' successful request.
   ''' </summary>
   Private Shared _typConsignment As clsConsignmentPricing
   Private Shared _typWMS_ServiceRate As WMS_ServiceRate_Pricing
   Private Shared _typIMS_Pricing As Inventory_Pricing
   Private Shared _typSupplierProductPricing As SupplierProductPricing
   Private Shared _typMicroLabTestPricing As MicroLabTestPricing
   Private Shared _typStockOrder As StockOrder
   Private Shared _typCustomerOrder As CustomerOrder

   ''' <summary>
   ''' Set only after a non-Nothing instance is stored; while it is False, the next call rebuilds
   ''' the instance.
   ''' </summary>
   Private Shared _bInitialised_Consignment As Boolean = False
   Private Shared _bInitialised_WMSServiceRate As Boolean = False
   Private Shared _bInitialised_StockOrder As Boolean = False
   Private Shared _bInitialised_CustomerOrder As Boolean = False

   Public Shared Function GetConsignmentPricing(ByVal typConnection As IConnectionVars) As clsConsignmentPricing
      Try

         If _bInitialised_Consignment = False Then
            _typConsignment = DBStructure.clsDynamicPricing.GetDynamicPricing_Consignment(typConnection)
            If IsNothing(_typConsignment) Then
               _bInitialised_Consignment = False
            Else
               _bInitialised_Consignment = True
            End If
         Else
            ' On reuse, only the error handler is replaced with the current caller's, and the
            ' instance itself is not rebuilt.
            _typConsignment.CentralHandler = typConnection.chlHandler
         End If
      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typConsignment
   End Function
   ''' <summary>
   ''' Built once. Unlike the consignment accessor, later calls get the cached object unchanged and
   ''' use the typConnection passed only for error reporting.
   ''' </summary>
   Public Shared Function WMS_ServiceRate(ByVal typConnection As IConnectionVars) As WMS_ServiceRate_Pricing
      Try

         If _bInitialised_WMSServiceRate = False Then

            _typWMS_ServiceRate = DBStructure.clsDynamicPricing.GetDynamicPricing_WMS_ServiceRate_Pricing(typConnection)
            If _typWMS_ServiceRate IsNot Nothing Then
               _bInitialised_WMSServiceRate = True
            End If
         End If
      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typWMS_ServiceRate


   End Function
   Public Shared Function IMS_GetPrice(ByVal typConnection As IConnectionVars, Optional ByVal bDoNotUseCache As Boolean = False) As Inventory_Pricing
      Try
         ' Bypasses the cache by returning a newly built object, leaving the shared one untouched.
         If bDoNotUseCache = True Then
            Return DBStructure.clsDynamicPricing.GetDynamicPricing_Inventory(typConnection)
         End If

         ' Cached by a Nothing test alone, so a failed build is tried again on the next call.
         If _typIMS_Pricing Is Nothing Then
            _typIMS_Pricing = DBStructure.clsDynamicPricing.GetDynamicPricing_Inventory(typConnection)
         End If
      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typIMS_Pricing
   End Function
   ''' <summary>
   ''' Created on first use and then reused, and later connections are not applied to it.
   ''' </summary>
   Public Shared Function SupplierProductPricing(ByVal typConnection As IConnectionVars) As SupplierProductPricing
      Try
         If _typSupplierProductPricing Is Nothing Then
            _typSupplierProductPricing = DBStructure.clsDynamicPricing.GetDynamicPricing_SupplierProductPricing(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typSupplierProductPricing
   End Function
   ''' <summary>
   ''' Uses the same lazy caching as SupplierProductPricing.
   ''' </summary>
   Public Shared Function MicroLabTestPricing(ByVal typConnection As IConnectionVars) As MicroLabTestPricing
      Try
         If _typMicroLabTestPricing Is Nothing Then
            _typMicroLabTestPricing = DBStructure.clsDynamicPricing.GetDynamicPricing_LabTestPricing(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typMicroLabTestPricing
   End Function
   Public Shared Function StockOrder(ByVal typConnection As IConnectionVars) As StockOrder
      Try
         If _bInitialised_StockOrder = False Then
            _typStockOrder = DBStructure.clsDynamicPricing.GetDynamicPricing_StockOrder(typConnection)
            If IsNothing(_typStockOrder) Then
               _bInitialised_StockOrder = False
            Else
               _bInitialised_StockOrder = True
            End If
         Else
            ' On reuse, the cached order object is pointed at the current caller's connection
            ' before it is returned.
            _typStockOrder.Connection = typConnection
         End If
      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typStockOrder
   End Function

   ''' <summary>
   ''' Uses the same caching as StockOrder for CustomerOrder and refreshes Connection on reuse.
   ''' </summary>
   Public Shared Function CustomerOrder(ByVal typConnection As IConnectionVars) As CustomerOrder
      Try
         If _bInitialised_CustomerOrder = False Then
            _typCustomerOrder = DBStructure.clsDynamicPricing.GetDynamicPricing_CustomerOrder(typConnection)
            If IsNothing(_typCustomerOrder) Then
               _bInitialised_CustomerOrder = False
            Else
               _bInitialised_CustomerOrder = True
            End If
         Else
            _typCustomerOrder.Connection = typConnection
         End If
      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return _typCustomerOrder
   End Function
End Class
