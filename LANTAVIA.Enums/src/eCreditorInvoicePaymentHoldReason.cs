/// <summary>
/// Five hold reasons numbered 1–5; a zero value, the default, has no name.
/// </summary>
public enum eCreditorInvoicePaymentHoldReason
{
    ExceedsPOAmount = 1,
    PONotReceipted = 2,
    IncorrectCategory = 3,
    AutomaticHold = 4,
    ManualHold = 5,
}
