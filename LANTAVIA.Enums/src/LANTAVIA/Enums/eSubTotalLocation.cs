/*
 * The sign picks the side: negative puts subtotals above the rows, positive below; 0 has no name.
 */
namespace LANTAVIA.Enums
{
    public enum eSubTotalLocation
    {
        AboveRows = -1,
        BelowRows = 1,
    }
}
