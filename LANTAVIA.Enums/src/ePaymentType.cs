/// <summary>
/// Cash = 0 is the default; these numbers differ from EnumPOSPaymentType.
/// </summary>
public enum ePaymentType
{
    Cash = 0,
    CreditCard = 1,
    Cheque_Manual = 2,
    EFT_Manual = 3,
    Cheque_Auto = 4,
    EFT_Auto = 5,
    Voucher = 6,
    Unspecified = 7,
    Afterpay = 8,
    // Names the callers use for the members above.
    ChequeManual = Cheque_Manual, ChequeAuto = Cheque_Auto, EFTManual = EFT_Manual,
    EFTAuto = EFT_Auto,
    // Names the callers use for the members above.
    Cheque = Cheque_Manual
}
