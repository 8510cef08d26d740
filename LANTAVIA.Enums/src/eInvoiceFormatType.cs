/// <summary>
/// Four format kinds numbered 1–4; a default 0 matches none of them.
/// </summary>
public enum eInvoiceFormatType
{
    Detail = 1,
    Consolidated = 2,
    SalesReceipt = 3,
    BCTI = 4,
}
