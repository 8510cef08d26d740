/// <summary>
/// Consignment credit states one to six, from Entered through Invoiced to Cancelled.
/// </summary>
public enum e_ConsignCreditStatus
{
    Entered         = 1,
    Priced          = 2,
    ReadyToInvoice  = 3,
    PreInvoice      = 4,
    Invoiced        = 5,
    Cancelled       = 6
}
