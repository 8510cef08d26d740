' Reprices every line of one sales order, rolls the results up into order totals and saves the
' order. Calculate picks the pricing date and asks a pricing object for each line's unit price and
' discount. It then hands each line to CalculatePrice for discount, tax, extension and total. The
' pricing object comes from GetDynamicPricing_Inventory, which may load an Inventory_Pricing type
' from an assembly named by the parameters that GetPricingDLLFullPathName reads, and otherwise
' uses the built-in Inventory_Pricing.
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Enums
Imports LANTAVIA.Entities
Imports CommonLibrary
Imports System.Reflection
Public Class clsSalesOrderPrice


  ''' <summary>
  ''' Returns True only when UpdateSalesOrder reports success. Any exception, including one rethrown
  ''' by CalculatePrice, goes to the connection's error handler and yields False instead of
  ''' propagating.
  ''' </summary>
  Public Shared Function Calculate(lSalesOrderID As Long, typConnection As IConnectionVars) As Boolean
    Dim bRetVal As Boolean = False
    Try
      Dim objDefaultValues As New clsDefaultValueVar(typConnection, "SALES_ORDER_PRICING")
      'Create the Pricing Class so we can get a price
      Dim clsPriceObject As IInventory_Pricing = GetDynamicPricing_Inventory(typConnection)
      ' Val turns a missing or non-numeric setting into 0, which selects the order date as the
      ' pricing date.
      Dim lSalesOrderPriceField As Long = Val(objDefaultValues.GetValue(sCode:="SALES_ORD_PRICE_FIELD", eReturnField:="1"))
      Dim enumPriceField As eSalesPriceField
      If lSalesOrderPriceField = 0 Then
        enumPriceField = eSalesPriceField.OrderDate
      Else
        enumPriceField = clsSalesPriceFieldVar.GetEnumValue(lSalesOrderPriceField, typConnection)
      End If
      Dim typSalesOrder As cls_SalesOrder = clsSalesOrder.GetSalesOrder(lSalesOrderID, typConnection, False)
      typSalesOrder.SalesOrderLines = clsSalesOrderLine.GetSalesOrderLines(lSalesOrderID, typConnection, True)
      For Each sol As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
        Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, sol.ProductID, False, True)
        Dim dtPriceDate As Date
        If enumPriceField = eSalesPriceField.Delivery_Date Then
          dtPriceDate = typSalesOrder.DeliveryDate
        End If
        ' Year 1 is the default Date value. It is seen when delivery-date pricing is off or the
        ' order has no delivery date, and the order date is then used instead.
        If dtPriceDate.Year = 1 Then dtPriceDate = typSalesOrder.OrderDate
        ' The pricing request combines customer, group, product, unit of measure, the debtor's
        ' parent and the chosen date. The debtor is fetched again for every line to get ParentID.
        Dim typPricing As New IMS_PricingDetail With {.CustomerID = typSalesOrder.CustomerID,
                                                      .CustomerGroupID = typSalesOrder.Customer.CustomGroupID,
                                                      .AltCustomerGroupID = typSalesOrder.Customer.AltCustomerGroupID,
                                                      .ProductID = sol.ProductID,
                                                      .ProductGroupID = typProduct.ProductGroupID,
                                                      .DebtorPricingGroupID = typSalesOrder.Customer.PricingCodeID,
                                                      .UnitOfMeasureID = typProduct.Sales_UOMID,
                                                      .ParentID = clsDebtor.GetDebtor(typSalesOrder.CustomerID, typConnection, False, False).ParentID,
                                                      .PricingDate = dtPriceDate}
        ' The returned price and discount overwrite whatever the line held, and the line is marked
        ' as not manually priced. CalculatePrice then derives every dependent amount from them.
        Dim typPriceDetail As IMS_PricingResult = clsPriceObject.GetPrice(typPricing)
        sol.UnitPrice = typPriceDetail.UnitPrice
        sol.DiscPercentage = typPriceDetail.DiscountPerc
        sol.ManualPrice = YesNoType.No
        CalculatePrice(sol, typConnection)
      Next
      'replacement for CalculateSalesOrderLineTotals
      Dim iTaxDecimals As Integer = Val(New clsDefaultValueVar(typConnection, "SALES_ORDER").GetValue(sCode:="TAX_DECIMALS", eReturnField:=EnumReturnValue.ID))
      ' These totals are rebuilt from the freshly priced lines and the order's extra charges.
      Dim decTempCharges As Decimal = 0
      Dim decTempSub As Decimal = 0
      Dim decTempTax As Decimal = 0
      ' Subtotal sums LineExtension, which is already net of discount. Each line's tax is rounded
      ' to the configured tax decimals before it is added.
      For i As Integer = 0 To typSalesOrder.SalesOrderLines.Count - 1
        With typSalesOrder.SalesOrderLines(i)
          Dim LineExtension As Decimal = .LineExtension
          decTempSub = decTempSub + .LineExtension
          decTempTax = decTempTax + System.Math.Round(.Tax, iTaxDecimals)
        End With
      Next
      For Each dr As cls_SalesOrderExtraCharge In typSalesOrder.SalesOrderExtraCharges
        With dr
          ' Each extra charge contributes its charge total less its own discount, and its tax is
          ' rounded the same way as line tax.
          decTempCharges = decTempCharges + (dr.ChargeTotal.ToString() - dr.DiscAmount)
          decTempTax = decTempTax + System.Math.Round(.Tax, iTaxDecimals)
        End With
      Next
      typSalesOrder.SubTotal = decTempSub
      typSalesOrder.TotalExtraCharges = decTempCharges
      typSalesOrder.Tax = decTempTax
      ' For example, a subtotal of 100, charges of 10 and tax of 11 give a TotalAmount of 121.
      typSalesOrder.TotalAmount = decTempSub + decTempCharges + decTempTax
      ' The order header and totals are persisted here, and the boolean result becomes the
      ' method's return value.
      bRetVal = clsSalesOrder.UpdateSalesOrder(typSalesOrder, False, False, False, False, typConnection, False, False, Nothing, Nothing, False)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      bRetVal = False
    End Try
    Return bRetVal
  End Function

  ''' <summary>
  ''' Computes discount, tax, extension and totals for one line from UnitPrice, QtyOrdered,
  ''' DiscPercentage and the rate of TaxID. Unlike Calculate, it reports and then rethrows errors.
  ''' </summary>
  Public Shared Sub CalculatePrice(ByVal typSalesOrderLine As cls_SalesOrderLine, typConnection As IConnectionVars)
    Try
      Dim typTaxCodes As New Hashtable
      Dim m_decTaxRate As Decimal = 0
      Dim m_decTaxAmount As Decimal = 0
      Dim m_decUnitPriceInclTax As Decimal = 0
      Dim m_decLineExtension As Decimal = 0
      Dim m_decDiscountAmount As Decimal = 0
      Dim m_decBaseAmount As Decimal = 0
      Dim m_decTotal As Decimal = 0
      With typSalesOrderLine
        If typTaxCodes(.TaxID) Is Nothing Then
          ' The TAX parameter yields a percentage rate, which is divided by 100 wherever it is
          ' applied.
          m_decTaxRate = typConnection.prmParameters.GetParamID("TAX", SearchParam_Types.ID, .TaxID, enumSortBy:=SearchParam_SortByTypes.Both)
          typTaxCodes(.TaxID) = m_decTaxRate
        Else
          m_decTaxRate = typTaxCodes(.TaxID)
        End If
        ' True only when the stored setting ID equals the ID of Yes. It selects whether tax is
        ' added to the unit price before the quantity is applied.
        Dim bCalcGSTBeforeApplyQty As Boolean = Val(New clsDefaultValueVar(typConnection, "SALES_ORDER_PRICING").GetValue("CALC_GST_BEFORE_APPLY_QTY", eReturnField:=EnumReturnValue.ID)) = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ReturnTypes.ID)
        Dim iTaxDecimals As Integer = Val(New clsDefaultValueVar(typConnection, "SALES_ORDER").GetValue(sCode:="TAX_DECIMALS", eReturnField:=EnumReturnValue.ID))
        ' Tax-inclusive path. With price 10, rate 10%, quantity 3, discount 5% and 2 decimals:
        ' incl price 11.00, base 33.00, discount 1.65, net base 31.35, extension 28.50, tax 2.85,
        ' total 31.35.
        If bCalcGSTBeforeApplyQty Then
          'calculate the unit price incl GST
          m_decTaxAmount = Math.Round(.UnitPrice * (m_decTaxRate / 100), iTaxDecimals)
          m_decUnitPriceInclTax = .UnitPrice + m_decTaxAmount
          'calculate the base amount 
          m_decBaseAmount = Math.Round(.QtyOrdered * m_decUnitPriceInclTax, 2)
          'calculate the discount amount
          If .DiscPercentage <> 0 Then
            m_decDiscountAmount = Math.Round((m_decBaseAmount * .DiscPercentage / 100), 2)
          Else
            m_decDiscountAmount = 0
          End If
          'Calculate the total
          m_decBaseAmount = Math.Round(m_decBaseAmount - m_decDiscountAmount, 2)
          'Calculate Line extension(The amount before tax and after discount)
          If m_decTaxRate = -100 Then
            ' At a rate of -100 the divisor 1 + rate/100 would be zero, so the extension is set to
            ' zero instead.
            m_decLineExtension = Math.Round(0, iTaxDecimals)
          Else
            ' Removes tax from the tax-inclusive base, for example 31.35 / 1.10 = 28.50.
            m_decLineExtension = Math.Round(m_decBaseAmount / (1 + (m_decTaxRate / 100)), iTaxDecimals)
            ' Converts the tax-inclusive discount to its ex-tax amount, for example 1.65 -
            ' round(1.65 - 1.50) = 1.50.
            m_decDiscountAmount = m_decDiscountAmount - Math.Round(m_decDiscountAmount - (m_decDiscountAmount / (1 + (m_decTaxRate / 100))), iTaxDecimals)
          End If
          'Calculate the Tax amount
          m_decTaxAmount = Math.Round(m_decBaseAmount - m_decLineExtension, iTaxDecimals)
          ' In this path the line total is the discounted tax-inclusive base itself.
          m_decTotal = m_decBaseAmount
        Else
          ' Tax-exclusive path. With the same inputs: extension 30.00, discount 1.50 (always
          ' rounded to 2 places), net extension 28.50, tax 2.85, total 31.35. UnitPriceInclTax is
          ' still 11.00.
          m_decTaxAmount = Math.Round(.UnitPrice * (m_decTaxRate / 100), iTaxDecimals)
          m_decUnitPriceInclTax = .UnitPrice + m_decTaxAmount
          'calculate the line extension
          m_decLineExtension = Math.Round(.QtyOrdered * .UnitPrice, iTaxDecimals)
          'calculate the discount amount
          If .DiscPercentage <> 0 Then
            m_decDiscountAmount = Math.Round((m_decLineExtension * .DiscPercentage / 100), 2)
          Else
            m_decDiscountAmount = 0
          End If
          m_decLineExtension = m_decLineExtension - m_decDiscountAmount
          'calculate the tax amount
          m_decTaxAmount = Math.Round(m_decLineExtension * (m_decTaxRate / 100), iTaxDecimals)
          'calculate Total
          m_decTotal = m_decLineExtension + m_decTaxAmount
        End If
        ' Results are stored on the line, where Calculate later reads LineExtension and Tax to
        ' build the order totals.
        .DiscountAmount = m_decDiscountAmount
        .Tax = m_decTaxAmount
        .TaxRate = m_decTaxRate
        .UnitPriceInclTax = m_decUnitPriceInclTax
        .LineExtension = m_decLineExtension
        ' The line total is rounded to 2 places, independent of the tax decimal setting.
        .LineTotal = Math.Round(m_decTotal, 2)
        .CataloguePrice = YesNoType.No
      End With
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Reads the DEFAULT entry of PRICING_IN_USE, whose NumField1 is used as the key into
  ''' PRICING_MODULES, and takes that entry's TextField1 as a file name. It returns the executable's
  ''' folder plus that file name. The result is "" when either parameter has no positive ID, when
  ''' the file name is empty, or when an error occurs.
  ''' </summary>
  Private Shared Function GetPricingDLLFullPathName(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As String
    Dim strRetVal As String = ""
    Try
      Dim typPricing_In_Use As cls_Param = typConnection.prmParameters.GetParamClass("PRICING_IN_USE", SearchParam_SortByTypes.id, "DEFAULT")

      If typPricing_In_Use.ID > 0 Then
        Dim typParamMultiLink As cls_Param = typConnection.prmParameters.GetParamClass("PRICING_MODULES", CLng(typPricing_In_Use.NumField1))
        If typParamMultiLink.ID > 0 Then
          Dim strDLL_FileName As String = typParamMultiLink.TextField1
          If strDLL_FileName <> "" Then
            Dim strDLL_FilePath As String = System.Windows.Forms.Application.ExecutablePath
            ' Cuts the executable path at its last backslash, keeping the backslash, to get the
            ' folder.
            strDLL_FilePath = strDLL_FilePath.Substring(0, strDLL_FilePath.LastIndexOf("\")) & "\"
            strRetVal = strDLL_FilePath & strDLL_FileName
          End If
        End If
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return strRetVal
  End Function

  ''' <summary>
  ''' The built-in object is created first, so it is what gets returned when no module is configured
  ''' or when loading or creating the external type fails, since errors are reported but not
  ''' rethrown.
  ''' </summary>
  Private Shared Function GetDynamicPricing_Inventory(ByVal typConnection As LANTAVIA.Interfaces.IConnectionVars) As LANTAVIA.Interfaces.IInventory_Pricing
    Dim objRetVal As LANTAVIA.Interfaces.IInventory_Pricing = New Inventory_Pricing(typConnection)
    Try
      Dim strDLL_FullPathName As String = GetPricingDLLFullPathName(typConnection)
      Dim myAssemblyFile As Assembly
      Dim myTypesList As Type()
      Dim myFileName As New CommonFunctions()
      ' When no pricing module is configured the path is empty, and the default object created
      ' above is returned.
      If strDLL_FullPathName = "" Then Return objRetVal
      myAssemblyFile = [Assembly].LoadFile(strDLL_FullPathName)

      'Get a list of the types that exist in the assembly.
      myTypesList = myAssemblyFile.GetTypes()

      Dim typFoundClass As Type = Nothing
      For Each typFoundClass In myTypesList
        If typFoundClass.Name.ToUpper = "INVENTORY_PRICING" Then
          Exit For
        End If
      Next
      ' Checked again after the loop because, when no type matches, the loop variable is left
      ' holding the last type examined.
      If typFoundClass.Name.ToUpper = "INVENTORY_PRICING" Then
        Dim objParams(0) As Object
        objParams(0) = typConnection
        ' The type is created through a constructor taking the connection. The CType means it must
        ' convert to the built-in Inventory_Pricing, otherwise the cast throws and the default
        ' object is kept.
        objRetVal = CType(Activator.CreateInstance(typFoundClass, objParams), Inventory_Pricing)
      End If
      If IsNothing(objRetVal) Then
        objRetVal = New Inventory_Pricing(typConnection)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return objRetVal
  End Function

End Class
