Imports System.Data.Common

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
        Dim typResult As New IMS_PricingResult With {.ProductID = typPricing.ProductID, .ParamUOMID = typPricing.UnitOfMeasureID}
        Try
            Using conn As DbConnection = _typConnection.dbcConnector.GetNewConnection()
                If conn.State <> ConnectionState.Open Then conn.Open()
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = "SELECT TOP 1 [Price], [EffectiveDate] FROM [ProductPriceLevel] " &
                                      "WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID AND [PriceLevelID] = @PriceLevelID AND [EffectiveDate] <= @PricingDate " &
                                      "ORDER BY [EffectiveDate] DESC"
                    AddParameter(cmd, "@ProductID", typPricing.ProductID)
                    AddParameter(cmd, "@UOMID", typPricing.UnitOfMeasureID)
                    AddParameter(cmd, "@PriceLevelID", typPricing.DebtorPricingGroupID)
                    AddParameter(cmd, "@PricingDate", typPricing.PricingDate)
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        If rdr.Read() Then
                            typResult.UnitPrice = CDec(Val(rdr("Price").ToString))
                            typResult.ListPrice = typResult.UnitPrice
                            typResult.SystemPrice = typResult.UnitPrice
                            If Not IsDBNull(rdr("EffectiveDate")) Then
                                typResult.UnitPriceEffectiveDate = CDate(rdr("EffectiveDate"))
                                typResult.ListPriceEffectiveDate = typResult.UnitPriceEffectiveDate
                            End If
                            typResult.UnitPriceFound = True
                            typResult.ListPriceFound = True
                        Else
                            typResult.Message = "No price level price for the product and unit of measure on " & typPricing.PricingDate.ToShortDateString
                        End If
                    End Using
                End Using
            End Using
            typResult.TotalAmount = typResult.UnitPrice * IIf(typPricing.Qty = 0, 1, typPricing.Qty)
        Catch ex As Exception
            typResult.Message = ex.Message
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    Private Shared Sub AddParameter(ByVal cmd As DbCommand, ByVal sName As String, ByVal objValue As Object)
        Dim prm As DbParameter = cmd.CreateParameter()
        prm.ParameterName = sName
        prm.Value = objValue
        cmd.Parameters.Add(prm)
    End Sub

End Class
