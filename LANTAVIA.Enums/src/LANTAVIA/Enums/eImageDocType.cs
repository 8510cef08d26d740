namespace LANTAVIA.Enums
{
    public enum EImageDocType //enumNumImageType
    {
        /// <summary>
        /// The values are stored, so keep them.
        /// </summary>
        Product = 1,
        InvoiceSignature = 2,
        POD = 3,
        TripAnsSignature = 4,
        Other = 5,
        RMS_Record = 6,
        SCALE = 7,
        Equipment = 8,
        Debtor = 9,
        Warehouse = 10,
        ConsignmentPhoto = 11,
        ProductSalesGroup = 12,
        QAPhoto = 13,
        StockOrderPhoto = 14,
        EventScanningPhoto = 15,
        MenuIcon = 16,
        // Names the callers use for the members above.
        enumWarehouse = Warehouse,
        // Members the callers use that the list above did not hold.
        POP = 17, ConsignmentBarcodeImage = 18, PNG = 19
    }
}
