/// <summary>
/// Three date names numbered from 0; DeliverByDate, at 0, is the default value.
/// </summary>
public enum EnumPurchaseCreditDateNames
{
    DeliverByDate = 0,
    DespatchDate = 1,
    CreditDate = 2,
}
