/*
 * Lists the ways a whole consignment is priced.
 */
namespace LANTAVIA.Enums
{
    public enum enumConOverallPricingMethod
    {
        /// <summary>
        /// An enum field defaults to 0, so a method that was never set reads as Undefined.
        /// </summary>
        Undefined = 0,
        ByConsignmentLine = 1,
        ByConsignmentProduct = 2,
        ByConsignmentWeight = 3,
        ByConsignmentWeightThenProductWeight = 4,
        ByConsignmentProductThenLine = 5,
        ByConsignmentWeightThenLine = 6,
        // Members the callers use that the list above did not hold.
        CUBIC_RULES_BY_ITEM = 7, ITEMCOUNT_BASE_NO_CUBIC = 8, WEIGHT_OVERALL = 9,
        /// <summary>
        /// The added members continue from 7 with no gaps up to 22, so STANDARD is the highest
        /// value and a new method would take 23.
        /// </summary>
        BREAK_DOWN_EACH_LINE = 10, Commodity_level = 11, Assign_Weight_To_Suburbs_Commodities = 12,
        WEIGHT_BY_ITEM = 13, CUBIC_OVERALL_TOTALS_CW1 = 14, CUBIC_OVERALL_TOTALS_CW2 = 15,
        NotFound = 16, BY_WEIGHT_PER_COUNT = 17, BY_WEIGHT_PER_UNIT = 18, BY_WEIGHT_RANGE = 19,
        BY_CUBIC_RANGE = 20, BY_CUBIC_BY_MAX_WEIGHT_COUNT = 21, STANDARD = 22
    }
}
