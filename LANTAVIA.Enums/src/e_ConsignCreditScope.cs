/// <summary>
/// What a consignment credit covers: a manual entry, an invoice or a consignment.
/// </summary>
public enum e_ConsignCreditScope
{
    Manual = 1,
    Invoice = 2,
    Consignment = 3
}
