namespace LANTAVIA.Enums
{
    /// <summary>
    /// barcode format Default Property Value 
    /// </summary>
    public enum EBarcodeType //enumNumSSCCType
    {
        /// <summary>
        /// The values are stored, so keep them.
        /// </summary>
        Code_39 = 1,
        Code_128 = 2,
        Code_EAN128 = 3,
        Code_EAN8 = 4,
        Code_EAN13 = 5
    }
}
