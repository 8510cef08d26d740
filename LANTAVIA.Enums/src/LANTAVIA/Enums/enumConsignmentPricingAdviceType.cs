/*
 * Chooses when the pricing advice pops up: when calculating, when saving, at both or never.
 */
namespace LANTAVIA.Enums
{
    public enum enumConsignmentPricingAdviceType
    {
        PopupWhenCalculate = 1,
        PopupWhenSaving = 2,
        PopupForBoth = 3,
        NoPopup = 4
    }
}
