namespace LANTAVIA.Enums
{
    /// <summary>
    /// Enums might need issue a database update on mrtables for 'ModulesAvailable'
    /// </summary>
    public enum enumLANTAVIAModules
    { 
        /// <summary>
        /// Every module has an explicit number, from 1 to 50 with no gaps. A new module takes 51.
        /// </summary>
        lantaviaTransport = 1,
        lantaviaRepairsMaint = 2,
        lantaviaCRM = 3,
        lantaviaPurchasing = 4,
        lantaviaManufacturing = 5,
        lantaviaFormulations = 6,
        lantaviaInventory = 7,
        lantaviaWarehouse = 8,
        lantaviaFinancial = 9,
        lantaviaAssets = 10,
        lantaviaSupport = 11,
        lantaviaMobile = 12,
        lantaviaFatigue = 13,
        lantaviaBulkEmailing = 14,
        lantaviaThaiFinance = 15,
        lantaviaRecords = 16,
        lantaviaWebTransport = 17,
        lantaviaWebWarehouse = 18,
        lantaviaMobility = 19,
        lantaviaForeignCurrency = 20,
        lantaviaSMS = 21,
        lantaviaWebInventory = 22,
        // Names the callers use for the members above.
        LANTAVIA_Manufacturing = lantaviaManufacturing,
        // Names the callers use for the members above.
        Warehouse = lantaviaWarehouse, eWarehouse = lantaviaWarehouse, ScreenMobile = lantaviaMobile,
        LANTAVIA_Remote_Data_Capture = lantaviaMobility,
        // Names the callers use for the members above.
        WMS = lantaviaWarehouse, MFG = lantaviaManufacturing, LANTAVIA_WMS = lantaviaWarehouse,
        SMS = lantaviaSMS, Email = lantaviaBulkEmailing,
        // Members the callers use that the list above did not hold.
        LANTAVIA_PAYMENTS_IN = 23, Mod_EBS = 24, eMultiLingual_Address = 25,
        LANTAVIA_ADMIN_MODULE = 26, Manufacturing_Modules = 27, Warehousing_Modules = 28,
        WithholdingTax = 29, Multicap = 30, eFreightTrack = 31, BAK = 32, General_Ledger = 33,
        AdministrationM = 34, InvoiceToCash_Modules = 35, DistSystem_Modules = 36, MRP_Modules = 37,
        Lead_Based_Sales_Module = 38, Service_Module = 39, CallCentre_Modules = 40,
        Distribution_Module = 41, LongStates = 42, LMS = 43, MFG_PrintNewFormat = 44, Addresses = 45,
        ICSTH = 46, Bookstore_Module = 47, PRODUCT_SCANNING = 48, AGL = 49, LANTAVIA_ATO = 50,
        // Names the callers use for the members above.
        Multi_Language = eMultiLingual_Address
    }
}
