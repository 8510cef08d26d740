/// <summary>
/// Kind of document an update targets, numbered one to five.
/// </summary>
public enum eUpdateDocumentType
{
	ProductCost			= 1,
	WorkCentre			= 2,
	Product				= 3,
	Procedure			= 4,
	Formula				= 5
}
