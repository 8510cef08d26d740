/// <summary>
/// TreeView DisplayOptions
/// </summary>
public enum eTreeDisplayOptions
{
	/// <summary>
	/// Only ShowCode has a set number; ShowDesc is 1 and ShowBoth is 2 by position, so inserting a
	/// member shifts them.
	/// </summary>
	ShowCode = 0,
	ShowDesc,
	ShowBoth,
}
