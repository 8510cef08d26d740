/// <summary>
/// Seven field kinds numbered 1–7; the default 0 is not one of them.
/// </summary>
public enum eLANTAVIAField
{
    ProductCode = 1,
    SerialBatch = 2,
    UseByDate = 3,
    PalletBarcode = 4,
    ProductBarcode = 5,
    Qty = 6,
    MfgDate = 7,
}
