/// <summary>
/// Kind of item a script error refers to, numbered one to eight.
/// </summary>
public enum eScriptErrorDocType
{
	SQLStatement = 1,
	MenuItem = 2,
	Param = 3,
	ParamDesc = 4,
	SecFunction = 5,
	SysMessage = 6,
	PrintFormat = 7,
	MenuIcon = 8
}
