/// <summary>
/// Payment is 1 and PromptPayment is 2; 0 matches neither member.
/// </summary>
public enum eDDEFTPaymentType
{
    Payment = 1,
    PromptPayment = 2,
}
