/*
 * Tells a stock movement action apart; the complete movement is 42 and the part pick is 43.
 */
namespace LANTAVIA.Enums
{
    public enum eStockMovementStockAction
    {
        PartPickStockMovement = 43,
        CompleteStockMovement = 42
    }
}
