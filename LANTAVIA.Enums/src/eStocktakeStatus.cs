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
	Cancelled			= 99,
	// Names the callers use for the members above.
	New = Generated, InputCounts = CountSheetPrinted, SummaryReport = EntryCompleted,
	Working = Generated, ReadyToEnterCount = CountSheetPrinted, ReadyToUpdate = EntryCompleted
}
