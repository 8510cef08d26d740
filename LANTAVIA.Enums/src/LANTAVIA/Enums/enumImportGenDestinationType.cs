namespace LANTAVIA.Enums
{
    /// <summary>
    /// Values are spread out by destination. GenericNonSpecific (9999) is used when no other
    /// destination fits.
    /// </summary>
    public enum enumImportGenDestinationType
    {
        Unknown = 0,
        Pricing = 1,
        Debtor = 20,
        Creditor = 30,
        IMS_Product = 40,
        WMS_Product = 50,
        TMS_FuelTransactions = 100,
        CreditorInvoice = 200,
        GLBudget = 1000,
        GLRevisedBudget = 1001,     // Requires a special flag. Will import with the GL_Year from MRTABLES
        GenericNonSpecific = 9999,      // to be used when none of the above applies - this is used to cut down Create files off being too big
        // Names the callers use for the members above.
        FuelTransaction = TMS_FuelTransactions, Null = Unknown, Pricing_General = Pricing,
        // Members the callers use that the list above did not hold.
        budgetImport = 1002, budgetRevisedImport = 1003, PricingRateCards = 1004,
        LiveProductData = 1005, ProductData = 1006, FuelEntry = 1007, JobReport = 1008,
        ServiceJob = 1009, Inventory = 1010, gdtImportProduct = 1011, gdtPricingImport = 1012,
        eidtFleetTable = 1013, DebtorTracking = 1014, DebtorSpecialImport = 1015,
        PricingParcels = 1016, Cost = 1017, loadTemplate = 1018, PRODUCT_IMPORT_FILE = 1019,
        eImportGenCampaignSurvey = 1020, eImportGenCampaignTemplate = 1021,
        eImportGenCampaignLeadDetails = 1022, PricingImport = 1023
    }
}
