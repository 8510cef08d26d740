public enum e_Creditor_Invoice_Type
{
	/// <summary>
	/// ManualInvoice is 0; 3 is unused.
	/// </summary>
	ManualInvoice = 0,
	LocalSubcontractorInvoice = 1,
	LinehaulSubcontractorInvoice = 2,
    CreditCardInvoice = 4,
    ServiceInvoice = 5,
	// Members the callers use that the list above did not hold.
	CREDITOR_INVOICE = 6, Creditor_Tax_Invoice = 7, SubcontractorReference = 8, Manifest = 9
}
