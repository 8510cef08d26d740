public enum eTransactionCodeType
{
	/// <summary>
	/// The numbers are external transaction codes, not a sequence; keep them exactly.
	/// </summary>
	Externally_Initiated_Debit_Item					    = 13,   // Direct Entry
	Externally_Initiated_Credit_Item_With_Exception	    = 50,   // Direct Entry
	Australian_Government_Security_Interest			    = 51,   // Direct Entry
	/// <summary>
	/// From here on, the codes are government transaction types.
	/// </summary>
	Family_Allowance									= 52,   // Government Transaction
	Pay													= 53,   // Government Transaction
	Pension												= 54,   // Government Transaction
	Allotment											= 55,   // Government Transaction
	Divident											= 56,   // Government Transaction
	Debenture_Note_Interest							    = 57    // Government Transaction
}
