/// <summary>
/// WorkDiary Status
/// </summary>
public enum eWorkDiaryStatus
{
	/// <summary>
	/// The values are stored, so keep them.
	/// </summary>
	Entered		= 1,
	Finalised	= 2
}
