public enum eSupportFinancialStatus
{
	/// <summary>
	/// Cancelled is 0 here, so an unset value reads as Cancelled.
	/// </summary>
	Cancelled		    = 0,
	Entered			    = 1,
	Support			    = 2,
	Priced			    = 3,
	Ready_to_Invoice	= 4,
	Invoiced_Completed	= 5,
	// Names the callers use for the members above.
	ReadyToInvoice = Ready_to_Invoice,
	// Names the callers use for the members above.
	Completed = Invoiced_Completed, OnSupport = Support
}
