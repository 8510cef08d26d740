/// <summary>
/// Cash receipt states; Entered is zero, followed by Corrected and Correcting.
/// </summary>
public enum e_CashReceiptStatus
{
    Entered     = 0,
    Corrected   = 1,
    Correcting  = 2
}
