namespace LANTAVIA.Enums;

public enum enumRowName
{
    /// <summary>
    /// No zero member; a default value names no row kind.
    /// </summary>
    GrandTotal = 1,
    SubTotalRows = 2,
    SubSubTotalRows = 3,
    // Names the callers use for the members above.
    SubTotal = SubTotalRows, SubSubTotal = SubSubTotalRows
}
