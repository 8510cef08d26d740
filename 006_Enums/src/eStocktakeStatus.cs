public enum eStocktakeStatus
{
	/// <summary>
	/// Cancelled is 99, apart from the step sequence 0 to 4.
	/// </summary>
	Generated			= 0,
	CountSheetPrinted	= 1,
	CountCompleted		= 2,
	EntryCompleted		= 3,
	Updated				= 4,
	Cancelled			= 99
}
