/// <summary>
/// Values 1, 2, 4 and 8 double each time; Email_Print is 8, not 1 plus 4.
/// </summary>
public enum eInvoiceMethod
{
    Print = 1,
    EDI = 2,
    Email = 4,
    Email_Print = 8,
}
