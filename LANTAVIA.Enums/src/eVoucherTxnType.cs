/// <summary>
/// Voucher transaction kinds, seven in all, from Created to Expired.
/// </summary>
public enum eVoucherTxnType
{
	Created			= 1,
	Activated		= 2,
	Payment			= 3,
	Changed			= 4,
	Deactivated		= 5,
	Cancelled		= 6,
	Expired			= 7
}
