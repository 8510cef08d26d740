' Defines two plain data holders for warehouse pricing. WMS_PricingDetail carries the inputs that
' describe what is being charged, and WMS_PricingResult carries the computed rate, tax, totals and
' message back. Both expose public fields with no validation, so any code holding an instance can
' change any value.
Imports LANTAVIA.Interfaces


Public Class WMS_PricingDetail
    Public CustomerID As Long
    Public WarehouseID As Long
    Public ChargeZoneID As Long
    Public ServiceCodeID As Long
    Public ProductGroupID As Long
    Public UnitOfMeasureID As Long
    Public _UnitOfMeasureDesc As String
    Public PricingDate As Date
    Public Qty As Decimal
    Public Cubic As Double
    Public Weight As Double
    Public ParentWarehouseID As Long
    Public ParentDebtorID As Long
    Public ChargeTypeID As Long
    Public _bDeriveUOMFromPricing As Boolean
    Public TotalItems As Integer 'Number of order lines 
    Public TotalCubic As Decimal
    Public PrincipalID As Long
    Public BinClassID As Long
    Public PackageTypeID As Long
    Public PalletTypeID As Long
    Public SubcontractorID As Long
    Public SubcontractorChargeAccountID As Long
    Public SubcontractorZoneID As Long
    Public CommodityID As Long


    ''' <summary>
    ''' Setting the numeric fields to 0 repeats the runtime defaults; the step with an effect is
    ''' _UnitOfMeasureDesc becoming an empty string instead of Nothing. PricingDate, TotalItems,
    ''' TotalCubic, PackageTypeID and PalletTypeID are not set here and keep their type defaults.
    ''' </summary>
    Public Sub New()
        CustomerID = 0
        WarehouseID = 0
        ChargeZoneID = 0
        ServiceCodeID = 0
        ProductGroupID = 0
        UnitOfMeasureID = 0
        _UnitOfMeasureDesc = ""
        Qty = 0
        Cubic = 0
        Weight = 0
        ParentWarehouseID = 0
        ParentDebtorID = 0
        ChargeTypeID = 0
        _bDeriveUOMFromPricing = False
        PrincipalID = 0
        BinClassID = 0
        SubcontractorID = 0
        SubcontractorChargeAccountID = 0
        SubcontractorZoneID = 0
        CommodityID = 0

    End Sub

End Class

Public Class WMS_PricingResult
    Public UnitRate As Decimal
    Public TaxAmount As Decimal
    Public TaxRate As Decimal
    Public TotalAmount As Decimal
    Public Message As String
    Public Discount As Decimal
    Public ChargeUOMID As Long
    Public ChargeUOMCode As String
    Public FoundRate As LANTAVIA.Enums.YesNoType


    ''' <summary>
    ''' Message and ChargeUOMCode start as empty strings, while FoundRate is not set and keeps the
    ''' enum's zero value.
    ''' </summary>
    Public Sub New()
        UnitRate = 0
        TaxAmount = 0
        TaxRate = 0
        TotalAmount = 0
        Message = ""
        Discount = 0
        ChargeUOMID = 0
        ChargeUOMCode = ""
    End Sub

End Class
