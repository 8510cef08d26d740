/// <summary>
/// Sales order line shape, one to three: single-single, single-multi or multi-multi.
/// </summary>
public enum eSalesOrderLineType
{
	SingleSingle	= 1,
	SingleMulti		= 2,
	MultiMulti		= 3
}
