namespace LANTAVIA.Enums
{
    /// <summary>
    /// Enums might need issue a database update on mrtables for 'ModulesAvailable'
    /// </summary>
    public enum enumLANTAVIAModules
    { 
        /// <summary>
        /// Every module has an explicit number, from 1 to 22 with no gaps. A new module takes 23.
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
        LANTAVIA_Remote_Data_Capture = lantaviaMobility
    }
}
