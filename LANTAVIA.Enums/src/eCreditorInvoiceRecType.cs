/// <summary>
/// Invoice = 0 is the default record type.
/// </summary>
public enum eCreditorInvoiceRecType
{
    Invoice = 0,
    AdjustmentNote = 1,
    ServiceInvoice = 2,
    ServiceAdjustment = 3,
    Template = 4,
    // Names the callers use for the members above.
    Creditnote = AdjustmentNote, Adjustment = AdjustmentNote,
    // Members the callers use that the list above did not hold.
    tCreditNoteGLVat = 5, WorkingInvoice = 6
}
