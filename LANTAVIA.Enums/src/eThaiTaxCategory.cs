public enum eThaiTaxCategory
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	VAT		= 1,
	WT		= 2,
	// Names the callers use for the members above.
	eInvoice = VAT, eWithholding = WT
}
