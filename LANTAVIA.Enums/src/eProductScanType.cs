/// <summary>
/// Six scan kinds numbered 1–6; the default 0 has no name.
/// </summary>
public enum eProductScanType
{
    NonScan = 1,
    ProductMulti = 2,
    ProductSingleScan = 3,
    ProductSerial = 4,
    ProductMultiSerial = 5,
    SerialOnly = 6,
}
