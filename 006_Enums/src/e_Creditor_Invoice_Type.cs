public enum e_Creditor_Invoice_Type
{
	/// <summary>
	/// ManualInvoice is 0; 3 is unused.
	/// </summary>
	ManualInvoice = 0,
	LocalSubcontractorInvoice = 1,
	LinehaulSubcontractorInvoice = 2,
    CreditCardInvoice = 4,
    ServiceInvoice = 5
}
