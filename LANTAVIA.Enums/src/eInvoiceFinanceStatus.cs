/// <summary>
/// Three states numbered 1–3, from Saved to Sent; 0 has no name.
/// </summary>
public enum eInvoiceFinanceStatus
{
    Saved = 1,
    Updated = 2,
    Sent = 3,
}
