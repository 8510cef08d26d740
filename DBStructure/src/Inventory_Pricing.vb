''' <summary>
''' The built-in inventory pricing module that clsDynamicPricing.GetDynamicPricing_Inventory
''' builds when no pricing library supplies an INVENTORY_PRICING type. GetPrice reads the latest
''' [ProductPriceLevel] row (the prices frmProductPriceLevels saves) for the product and unit of
''' measure on or before the pricing date, at the debtor's pricing group as price level.
''' </summary>
Public Class Inventory_Pricing
    Implements IInventory_Pricing

    Private _typConnection As IConnectionVars

    Public Sub New(ByVal typConnection As IConnectionVars)
        _typConnection = typConnection
    End Sub

    Public Function GetPrice(ByVal typPricing As IMS_PricingDetail) As IMS_PricingResult Implements IInventory_Pricing.GetPrice
        ' ProductID and ParamUOMID are copied from the request first, so every return, including a
        ' failed or empty lookup, still names the product and unit asked for.
        Dim typResult As New IMS_PricingResult With {.ProductID = typPricing.ProductID, .ParamUOMID = typPricing.UnitOfMeasureID}
        Try
            Dim sSQL As String = "SELECT TOP 1 [Price], [EffectiveDate] FROM [ProductPriceLevel] " &
                                 "WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID AND [PriceLevelID] = @PriceLevelID AND [EffectiveDate] <= @PricingDate " &
                                 "ORDER BY [EffectiveDate] DESC"
            ' All four values are passed as named parameters, not written into the SQL text.
            Dim dtsPrice As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL, "Table", New Hashtable From {{"@ProductID", typPricing.ProductID}, {"@UOMID", typPricing.UnitOfMeasureID},
                                                                                                               {"@PriceLevelID", typPricing.DebtorPricingGroupID}, {"@PricingDate", typPricing.PricingDate}})
            ' An error fills Message and leaves the price fields and Found flags unset, and an
            ' empty result falls to Case Else with only a Message.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsPrice)
                Case TrueFalseErrorType.Error
                    typResult.Message = _typConnection.dbcConnector.GetErrorException.Message
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim drwPrice As DataRow = dtsPrice.Tables(0).Rows(0)
                    ' Val reads the leading number of the text, so "12.5" gives 12.5 and a NULL
                    ' price, which becomes empty text, gives 0.
                    typResult.UnitPrice = CDec(Val(drwPrice("Price").ToString))
                    typResult.ListPrice = typResult.UnitPrice
                    typResult.SystemPrice = typResult.UnitPrice
                    ' A NULL EffectiveDate leaves both effective dates unset, while the Found
                    ' flags below are still set to True.
                    If Not IsDBNull(drwPrice("EffectiveDate")) Then
                        typResult.UnitPriceEffectiveDate = CDate(drwPrice("EffectiveDate"))
                        typResult.ListPriceEffectiveDate = typResult.UnitPriceEffectiveDate
                    End If
                    typResult.UnitPriceFound = True
                    typResult.ListPriceFound = True
                Case Else
                    typResult.Message = "No price level price for the product and unit of measure on " & typPricing.PricingDate.ToShortDateString
            End Select
            ' A quantity of zero is priced as one, so a price of 12.5 gives a total of 12.5 at Qty
            ' 0 and 37.5 at Qty 3.
            typResult.TotalAmount = typResult.UnitPrice * IIf(typPricing.Qty = 0, 1, typPricing.Qty)
        Catch ex As Exception
            ' Exceptions are reported to the handler, not rethrown, so the caller still gets a
            ' result carrying the message.
            typResult.Message = ex.Message
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

End Class
