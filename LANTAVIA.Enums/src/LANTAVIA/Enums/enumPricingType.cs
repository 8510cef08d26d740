namespace LANTAVIA.Enums;

/// <summary>
/// Sales and cost pricing split at 100, so checks rely on that boundary; values 4 to 7 are unused.
/// </summary>
public enum enumPricingType
{
    ///Number < 100 will be for Customer/Sales Pricing, and Number >= 100 will be for cost pricing

    TMS_Pricing                  = 0,
    WMS_Pricing                  = 1,
    IMS_Volume_Pricing           = 2,

    IMS_Customer_Pricing         = 3,
    IMS_Customer_Retail_Pricing  = 8,
    SupplierProductPricing       = 9,

    IMS_CostPlus_Pricing         = 10,

    MicroLabTestPricing          = 11,
    ServiceFee                   = 12,


    /// <summary>
    /// Cost pricing starts here at 100.
    /// </summary>
    TMS_Costing                  = 100,
    WMS_Costing                  = 101,
    IMS_Costing                  = 102,
    // Names the callers use for the members above.
    Micro_LabTestPricing = MicroLabTestPricing,
    // Members the callers use that the list above did not hold.
    Selling = 103, Costing = 104, Costing_Extended = 105
}
