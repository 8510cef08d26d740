/// <summary>
/// Starts at 1; 0 is not a movement type.
/// </summary>
public enum eCreditorUpdateMovementTypes
{
    Invoices = 1,
    Credits = 2,
    Payments = 3,
    Journals = 4,
    WithholdingTax = 5,
    Adjustments = 6,
}
