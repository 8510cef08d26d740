/// <summary>
/// Where an extra charge comes from; None is zero and so the default.
/// </summary>
public enum e_ExtraCharge
{
	None = 0,
	ConsignmentExtraCharge = 1,
	ManualInvoiceExtraCharge = 2
}
