/// <summary>
/// What a sync entry refers to; Product is zero and so the default.
/// </summary>
public enum eSyncReferenceType
{
    Product             = 0,
    Debtor              = 1,
    SalesOrder          = 2
}
