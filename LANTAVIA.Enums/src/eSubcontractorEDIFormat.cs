/// <summary>
/// EDI format used with a subcontractor, numbered one to three, with no zero member.
/// </summary>
public enum eSubcontractorEDIFormat
{
	AusPost		    = 1,
	TollIPEC		= 2,
	TollPriority	= 3,
}
