' Chooses, for each pricing or costing area, either a class from an optional external DLL or the
' built-in class of the same kind. A private helper reads two parameter records to find the DLL
' file name and turns it into a path in the executable's folder. Most factory methods then load
' that assembly and look for a type by its upper-cased short name. They create it with the
' connection as its only constructor argument, and fall back to the built-in class when no DLL is
' configured or no type matches. The last three factories skip the DLL and always build the
' built-in class, and errors go to the connection's handler rather than being thrown.
Imports System.IO
Imports System.Reflection
Imports LANTAVIA.Interfaces

Public Class clsDynamicPricing

   ''' <summary>
   ''' Builds the full path of the pricing DLL, or returns "" when none is configured or on any
   ''' error, and callers treat "" as "use the built-in classes". The path is worked out again on
   ''' every call, with two parameter lookups each time.
   ''' </summary>
   Private Shared Function GetPricingDLLFullPathName(ByVal typConnection As IConnectionVars) As String

      Dim strPricingDLLFullPathName As String = ""

      Try
         Dim strPricingModulesDLLName As String = ""
         Dim paramClass As LANTAVIA.Entities.cls_Param
         Dim strAppFolder As String = ""

         ' PRICING_IN_USE, looked up by code DEFAULT, selects which PRICING_MODULES record
         ' applies, because its NumField1 is used as that record's ID in the next lookup. An ID
         ' below 1 means not found, and Exit Try leaves the path empty.
         paramClass = typConnection.prmParameters.GetParamClass("PRICING_IN_USE", LANTAVIA.Enums.SearchParam_SortByTypes.Code, "DEFAULT")
         If paramClass.ID < 1 Then Exit Try

         paramClass = typConnection.prmParameters.GetParamClass("PRICING_MODULES", CLng(paramClass.NumField1))
         If paramClass.ID < 1 Then Exit Try

         ' TextField1 of the module record holds only the DLL file name, not a folder, and an
         ' empty name means no external module is used.
         strPricingModulesDLLName = paramClass.TextField1

         If strPricingModulesDLLName = "" Then
            Return strPricingDLLFullPathName
         End If

         ' Strips the executable's file name but keeps the trailing backslash, so the DLL is
         ' expected beside the program: for "C:\App\Main.exe" and a name "Pricing.dll" the result
         ' is "C:\App\Pricing.dll".
         strAppFolder = Application.ExecutablePath
         strAppFolder = strAppFolder.Substring(0, strAppFolder.LastIndexOf("\")) & "\"
         strPricingDLLFullPathName = strAppFolder & strPricingModulesDLLName

      Catch Ex As Exception
         ' The path is assigned only in the last step, so any exception leaves it empty and
         ' callers fall back to the built-in classes.
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try

      Return strPricingDLLFullPathName
   End Function


   ''' <summary>
   ''' Returns the consignment pricing object, using the DLL type named CONSIGNMENT in any letter
   ''' case if there is one, otherwise the built-in clsConsignmentPricing.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_Consignment(ByVal typConnection As IConnectionVars) As clsConsignmentPricing

      Dim typConsignmentModule As clsConsignmentPricing = Nothing

      Try
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)

         If strPricingDLLFullPathName <> "" Then
            ' Unlike the other factories, this one checks the file first. When the file is
            ' missing, a message is shown with the path and Exit Function returns Nothing,
            ' skipping the built-in fallback below.
            If Not File.Exists(strPricingDLLFullPathName) Then
               typConnection.chlHandler.MLMsg_Handler("DynamicPricing_1", vbCritical, {strPricingDLLFullPathName})
               Exit Function
            End If
            Dim typFoundAssembly As System.Reflection.Assembly
            typFoundAssembly = System.Reflection.Assembly.LoadFrom(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            ' Matching uses the short type name upper-cased, so the namespace is ignored and the
            ' first match in GetTypes order wins.
            Dim typClass As Type = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "CONSIGNMENT")

            If typClass IsNot Nothing Then
               Dim methodMyParams(0) As Object
               methodMyParams(0) = typConnection
               ' The DLL type needs a public constructor that takes the connection and must be
               ' castable to clsConsignmentPricing. Otherwise the exception jumps past the
               ' fallback and Nothing is returned.
               typConsignmentModule = CType(Activator.CreateInstance(typClass, methodMyParams(0)), clsConsignmentPricing)
            End If
         End If

         ' Reached when no DLL is configured or the DLL has no matching type.
         If typConsignmentModule Is Nothing Then
            typConsignmentModule = New clsConsignmentPricing(typConnection)
         End If

      Catch Ex As Exception
         ' Any load, reflection or cast failure lands here and the method returns Nothing, because
         ' the fallback above sits inside the Try.
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return typConsignmentModule

   End Function

   ''' <summary>
   ''' Uses the same lookup for INVENTORY_PRICING and falls back to the built-in Inventory_Pricing.
   ''' The file is not checked beforehand, so a missing DLL shows up as an exception.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_Inventory(ByVal typConnection As IConnectionVars) As Inventory_Pricing

      Dim typInventoryModule As Inventory_Pricing = Nothing
      ' Declared outside the Try so that the Catch block can put the path in its message.
      Dim strPricingDLLFullPathName As String = ""

      Try
         strPricingDLLFullPathName = GetPricingDLLFullPathName(typConnection)

         If String.IsNullOrEmpty(strPricingDLLFullPathName) = False Then
            Dim typFoundAssembly As System.Reflection.Assembly
            Dim methodMyParams(0) As Object
            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            Dim typClass As Type = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "INVENTORY_PRICING")

            If typClass IsNot Nothing Then
               methodMyParams(0) = typConnection

               typInventoryModule = CType(Activator.CreateInstance(typClass, methodMyParams), Inventory_Pricing)

            End If
         End If

         If typInventoryModule Is Nothing Then
            typInventoryModule = New Inventory_Pricing(typConnection)
         End If

      Catch Ex As Exception
         ' When the message contains this error code, the DLL path is appended so the log shows
         ' which file was involved, while other exceptions are passed on whole. In both cases the
         ' method returns Nothing.
         If InStr(Ex.Message, "0x80070002") > 0 Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex.Message & " (" & strPricingDLLFullPathName & ")", vbCritical)
         Else
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
         End If
      End Try

      Return typInventoryModule

   End Function
   ''' <summary>
   ''' Follows the same pattern for INVENTORY_COSTING, with Inventory_Costing as the built-in
   ''' fallback and the same path-enriched error message.
   ''' </summary>
   Friend Shared Function GetDynamicCosting_Inventory(ByVal typConnection As IConnectionVars) As Inventory_Costing

      Dim typInventoryCostingModule As Inventory_Costing = Nothing
      Dim strPricingDLLFullPathName As String = ""

      Try
         strPricingDLLFullPathName = GetPricingDLLFullPathName(typConnection)

         If String.IsNullOrEmpty(strPricingDLLFullPathName) = False Then
            Dim typFoundAssembly As System.Reflection.Assembly
            Dim methodMyParams(0) As Object
            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            Dim typClass As Type = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "INVENTORY_COSTING")

            If typClass IsNot Nothing Then
               methodMyParams(0) = typConnection

               typInventoryCostingModule = CType(Activator.CreateInstance(typClass, methodMyParams), Inventory_Costing)

            End If
         End If

         If typInventoryCostingModule Is Nothing Then
            typInventoryCostingModule = New Inventory_Costing(typConnection)
         End If

      Catch Ex As Exception
         If InStr(Ex.Message, "0x80070002") > 0 Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex.Message & " (" & strPricingDLLFullPathName & ")", vbCritical)
         Else
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
         End If
      End Try

      Return typInventoryCostingModule
   End Function

   ''' <summary>
   ''' Follows the same pattern for WMS_SERVICERATE_PRICING, with WMS_ServiceRate_Pricing as the
   ''' fallback, and logs errors without the path.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_WMS_ServiceRate_Pricing(ByVal typConnection As IConnectionVars) As WMS_ServiceRate_Pricing

      Dim typWMS_ServicerRateModule As WMS_ServiceRate_Pricing = Nothing

      Try
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)

         If String.IsNullOrEmpty(strPricingDLLFullPathName) = False Then
            Dim typFoundAssembly As System.Reflection.Assembly
            Dim methodMyParams(0) As Object
            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            Dim typClass As Type = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "WMS_SERVICERATE_PRICING")

            If typClass IsNot Nothing Then
               methodMyParams(0) = typConnection

               typWMS_ServicerRateModule = CType(Activator.CreateInstance(typClass, methodMyParams), WMS_ServiceRate_Pricing)

            End If
         End If

         If typWMS_ServicerRateModule Is Nothing Then
            typWMS_ServicerRateModule = New WMS_ServiceRate_Pricing(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try

      Return typWMS_ServicerRateModule

   End Function

   ''' <summary>
   ''' Creates a transport price-list printer, from the DLL or built in, and prints straight away;
   ''' nothing is returned.
   ''' </summary>
   Public Shared Sub PrintTransportPriceList(ByVal typConnection As IConnectionVars)
      Try
         Dim typTransportPricingPrinting As TransportPricingPrinting = Nothing
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)
         Dim typClass As Type = Nothing
         Dim typListOfTypes As Object
         Dim typFoundAssembly As System.Reflection.Assembly
         Dim methodMyParams(0) As Object

         If strPricingDLLFullPathName <> "" Then
            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            typListOfTypes = typFoundAssembly.GetTypes()

            ' The loop leaves typClass at the last type it examined even when none matches, so the
            ' name is checked again below before an instance is created.
            For Each typItemType As Type In typListOfTypes
               typClass = typItemType
               If typClass.Name.ToUpper = "TRANSPORTPRICINGPRINTING" Then Exit For
            Next
         End If

         If typClass IsNot Nothing Then
            If typClass.Name.ToUpper = "TRANSPORTPRICINGPRINTING" Then
               methodMyParams(0) = typConnection
               typTransportPricingPrinting = CType(Activator.CreateInstance(typClass, methodMyParams), TransportPricingPrinting)
            End If
         End If

         ' Covers both the no-DLL case and the no-matching-type case, so PrintPriceList always
         ' runs on whichever printer was chosen.
         If IsNothing(typTransportPricingPrinting) Then
            typTransportPricingPrinting = New TransportPricingPrinting(typConnection)
         End If

         If Not IsNothing(typTransportPricingPrinting) Then
            typTransportPricingPrinting.PrintPriceList()
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try

   End Sub

   ''' <summary>
   ''' Works like PrintTransportPriceList, using CUSTOMERPRICINGPRINTING and the built-in
   ''' CustomerPricingPrinting.
   ''' </summary>
   Public Shared Sub PrintCustomerPriceList(ByVal typConnection As IConnectionVars)
      Try
         Dim typCustomerPricingPrinting As CustomerPricingPrinting = Nothing
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)
         Dim typClass As Type = Nothing
         Dim typFoundAssembly As System.Reflection.Assembly
         Dim methodMyParams(0) As Object

         If strPricingDLLFullPathName <> "" Then

            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            For Each typItemType As Type In typListOfTypes
               typClass = typItemType
               If typClass.Name.ToUpper = "CUSTOMERPRICINGPRINTING" Then Exit For
            Next

            ' When nothing matches, typClass holds the last type from the loop, which is why the
            ' name is tested before an instance is created.
            If typClass.Name.ToUpper = "CUSTOMERPRICINGPRINTING" Then
               methodMyParams(0) = typConnection
               typCustomerPricingPrinting = CType(Activator.CreateInstance(typClass, methodMyParams), CustomerPricingPrinting)
            End If
         End If

         If IsNothing(typCustomerPricingPrinting) Then
            typCustomerPricingPrinting = New CustomerPricingPrinting(typConnection)
         End If

         If Not IsNothing(typCustomerPricingPrinting) Then
            typCustomerPricingPrinting.PrintPriceList()
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
   End Sub

   ''' <summary>
   ''' Public, unlike most of the factories, and uses the same DLL lookup for TRANSPORT_COSTING with
   ''' Transport_Costing as the fallback.
   ''' </summary>
   Public Shared Function GetDynamicCosting_Manifest(ByVal typConnection As IConnectionVars) As Transport_Costing

      Dim typManifestCostingModule As Transport_Costing = Nothing

      Try
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)

         If strPricingDLLFullPathName <> "" Then

            Dim typFoundAssembly As System.Reflection.Assembly

            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            Dim typClass As Type = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "TRANSPORT_COSTING")

            If typClass IsNot Nothing Then
               Dim methodMyParams(0) As Object
               methodMyParams(0) = typConnection

               typManifestCostingModule = CType(Activator.CreateInstance(typClass, methodMyParams), Transport_Costing)

            End If
         End If

         If typManifestCostingModule Is Nothing Then
            typManifestCostingModule = New Transport_Costing(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return typManifestCostingModule

   End Function
   ''' <summary>
   ''' Follows the same pattern for SUPPLIERPRODUCTPRICING, with SupplierProductPricing as the
   ''' fallback.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_SupplierProductPricing(ByVal typConnection As IConnectionVars) As SupplierProductPricing

      Dim typSupplierProductPricing As SupplierProductPricing = Nothing

      Try
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)

         If String.IsNullOrEmpty(strPricingDLLFullPathName) = False Then
            Dim typFoundAssembly As System.Reflection.Assembly
            Dim methodMyParams(0) As Object
            Dim typClass As Type = Nothing
            Dim typListOfTypes() As Type
            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            typListOfTypes = typFoundAssembly.GetTypes()

            typClass = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "SUPPLIERPRODUCTPRICING")

            If typClass IsNot Nothing Then
               methodMyParams(0) = typConnection

               typSupplierProductPricing = CType(Activator.CreateInstance(typClass, methodMyParams), SupplierProductPricing)

            End If
         End If

         If typSupplierProductPricing Is Nothing Then
            typSupplierProductPricing = New SupplierProductPricing(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try

      Return typSupplierProductPricing
   End Function
   ''' <summary>
   ''' Follows the same pattern for MICROLABTESTPRICING, with MicroLabTestPricing as the fallback.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_LabTestPricing(ByVal typConnection As IConnectionVars) As MicroLabTestPricing

      Dim typMicroLabTestPricing As MicroLabTestPricing = Nothing

      Try
         Dim strPricingDLLFullPathName As String = GetPricingDLLFullPathName(typConnection)

         If String.IsNullOrEmpty(strPricingDLLFullPathName) = False Then
            Dim typFoundAssembly As System.Reflection.Assembly
            Dim methodMyParams(0) As Object
            typFoundAssembly = System.Reflection.Assembly.LoadFile(strPricingDLLFullPathName)

            Dim typListOfTypes() As Type = typFoundAssembly.GetTypes()

            Dim typClass As Type = typListOfTypes.FirstOrDefault(Function(t) t.Name.ToUpper = "MICROLABTESTPRICING")

            If typClass IsNot Nothing Then
               methodMyParams(0) = typConnection

               typMicroLabTestPricing = CType(Activator.CreateInstance(typClass, methodMyParams), MicroLabTestPricing)

            End If
         End If

         If typMicroLabTestPricing Is Nothing Then
            typMicroLabTestPricing = New MicroLabTestPricing(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return typMicroLabTestPricing
   End Function

   ''' <summary>
   ''' Makes no DLL lookup: the variable starts as Nothing, so the check always passes and a
   ''' built-in StockOrder is created. Nothing is returned only if its constructor throws.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_StockOrder(ByVal typConnection As IConnectionVars) As StockOrder
      Dim typStockOrder As StockOrder = Nothing

      Try

         If IsNothing(typStockOrder) Then
            typStockOrder = New StockOrder(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return typStockOrder
   End Function

   ''' <summary>
   ''' Works like GetDynamicPricing_StockOrder and always builds the built-in CustomerOrder.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_CustomerOrder(ByVal typConnection As IConnectionVars) As CustomerOrder
      Dim typCustomerOrder As CustomerOrder = Nothing

      Try

         If IsNothing(typCustomerOrder) Then
            typCustomerOrder = New CustomerOrder(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return typCustomerOrder
   End Function
   ''' <summary>
   ''' Works the same way and always builds the built-in CustomerOrderCosting.
   ''' </summary>
   Friend Shared Function GetDynamicPricing_CustomerOrderCosting(ByVal typConnection As IConnectionVars) As CustomerOrderCosting
      Dim typCustomerOrderCosting As CustomerOrderCosting = Nothing

      Try

         If IsNothing(typCustomerOrderCosting) Then
            typCustomerOrderCosting = New CustomerOrderCosting(typConnection)
         End If

      Catch Ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, vbCritical)
      End Try
      Return typCustomerOrderCosting
   End Function
End Class
