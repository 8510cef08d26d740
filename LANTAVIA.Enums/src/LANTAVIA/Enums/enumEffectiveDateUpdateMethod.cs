/*
 * Picks how an amount changes: raised by, lowered by, or set to a value.
 */
namespace LANTAVIA.Enums
{
    public enum enumEffectiveDateUpdateMethod
    {
        IncreaseBy = 1,
        DecreaseBy = 2,
        SetAmountTo = 3,
    }
}
