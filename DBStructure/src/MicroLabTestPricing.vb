' Prices a micro lab test for a supplier, product and lab test on a given date. GetPrice hands off
' to GetMicroLabTestPricing, which resolves the pricing code, builds a search from the three IDs
' and the date, and calls GetTestPricing. GetTestPricing tries the exact product first and, if no
' price is found, searches again with the product ID cleared to 0. The caller gets a message and,
' when a price exists, its cost and effective date; otherwise it gets a manual-price message. Each
' method sends exceptions to the connection's error handler and returns whatever result it had
' built.
Imports System.Windows.Forms
Imports LANTAVIA.Enums
Imports LANTAVIA.Interfaces
Imports LANTAVIA.Entities


Public Class MicroLabTestPricing
    ''' <summary>
    ''' Set once in the constructor; provides the error handler and is passed to every pricing-code
    ''' and pricing lookup.
    ''' </summary>
    Private _typConnection As IConnectionVars

#Region "INITIALIZATION"
    Public Sub New(typConnection As IConnectionVars)
        Try
            _typConnection = typConnection
        Catch ERR As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ERR, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "PROPERTIES"



#End Region

#Region "FUNCTIONS"


    Private Function GetMicroLabTestPricing(lSupplierID As Long, lProductID As Long, lLabTestID As Long, dtePricingDate As DateTime) As cls_MicroLabTestPricingResult
        Dim typMicroLabTestPricingResult As New cls_MicroLabTestPricingResult
        Dim typPricingSearch As New cls_PricingSearch
        Dim typTestPricing As cls_PricingResult
        Try

            With typPricingSearch
                .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.Micro_LabTestPricing, _typConnection)
                ' A code ID below 1 means no pricing code was found, so the result goes back with
                ' only Message set and TestCostFound at its default.
                If .PricingCodeID < 1 Then
                    typMicroLabTestPricingResult.Message = "System could not find pricing code for [" & enumPricingType.Micro_LabTestPricing.ToString & "]."
                    Return typMicroLabTestPricingResult
                End If
                .PricingTableID_1 = lSupplierID
                .PricingTableID_2 = lProductID
                .PricingTableID_3 = lLabTestID
                ' Drops the time of day, so a date at 15:30 is searched as the same date at
                ' midnight.
                .SearchDate = New Date(dtePricingDate.Year, dtePricingDate.Month, dtePricingDate.Day)
            End With
            typTestPricing = GetTestPricing(typPricingSearch)
            With typMicroLabTestPricingResult
                If typTestPricing.PriceFound Then
                    .Message = "Test Cost " & FormatCurrency(typTestPricing.FixedValue) & "."
                    .TestCost = typTestPricing.FixedValue
                    ' The total is just the test cost, because no other charges are added here.
                    .TotalCost = typTestPricing.FixedValue
                    .TestCostFound = typTestPricing.PriceFound
                    .TestCostEffectiveDate = typTestPricing.EffectiveDate
                Else
                    .Message = "Manual Price Required!"
                    .TestCost = 0
                    .TestCostFound = False
                    .TestCostEffectiveDate = Nothing
                End If
            End With

        Catch ERR As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ERR, MsgBoxStyle.Critical)
        End Try

        Return typMicroLabTestPricingResult

    End Function

    ''' <summary>
    ''' Overridable public entry point; if the lookup throws, the caller still gets a new, empty
    ''' result rather than Nothing.
    ''' </summary>
    Public Overridable Function GetPrice(lSupplierID As Long, lProductID As Long, lLabTestID As Long, dtePricingDate As DateTime) As cls_MicroLabTestPricingResult
        Dim typMicroLabTestPricingResult As New cls_MicroLabTestPricingResult

        Try

            typMicroLabTestPricingResult = GetMicroLabTestPricing(lSupplierID, lProductID, lLabTestID, dtePricingDate)

        Catch ERR As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ERR, MsgBoxStyle.Critical)
        End Try

        Return typMicroLabTestPricingResult
    End Function

    ''' <summary>
    ''' ByRef, so the product-ID fallback below changes the caller's search object.
    ''' </summary>
    Private Function GetTestPricing(ByRef typPricingSearch As cls_PricingSearch) As cls_PricingResult
        Dim typPricingResult As New cls_PricingResult

        Try

            typPricingResult = clsPricing.GetPricingResult(typPricingSearch, _typConnection)

            If typPricingResult.PriceFound = False Then
                ' Second attempt without a product, keeping the same supplier, lab test, pricing
                ' code and date.
                typPricingSearch.PricingTableID_2 = 0  'Product ID
                typPricingResult = clsPricing.GetPricingResult(typPricingSearch, _typConnection)
            End If

        Catch ERR As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ERR, MsgBoxStyle.Critical)
        End Try

        Return typPricingResult

    End Function


#End Region

End Class
