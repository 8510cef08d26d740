/// <summary>
/// Seven default field kinds numbered 1–7; a zero value has no name.
/// </summary>
public enum ePrincipalProductDefaultFieldType
{
    ProductGroup = 1,
    ProductType = 2,
    UOM = 3,
    TaxCode = 4,
    Traceability = 5,
    Commodity = 6,
    BarcodeScanMethod = 7,
}
