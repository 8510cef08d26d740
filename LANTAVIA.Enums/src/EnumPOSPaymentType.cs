/// <summary>
/// Payment kinds run 1–12 without gaps; 0, the default, has no name.
/// </summary>
public enum EnumPOSPaymentType
{
    Cash = 1,
    Visa = 2,
    MasterCard = 3,
    Diners = 4,
    Amex = 5,
    EFTPOS = 6,
    Cheque = 7,
    Voucher = 8,
    Other = 9,
    CreditNote = 10,
    Tyro = 11,
    Afterpay = 12
}
