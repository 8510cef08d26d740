/*
 * Numbers tax lines from 1 to 15 in the order declared, so a member's number is its position and
 * not the number in its name.
 */
namespace LANTAVIA.Enums
{
    public enum eWTTaxType
    {
        Line1 = 1,
        Line2 = 2,
        Line3 = 3,
        Line4a = 4,
        Line4b11 = 5,
        Line4b12 = 6,
        Line4b13 = 7,
        Line4b14 = 8,
        Line4b21 = 9,
        Line4b22 = 10,
        Line4b23 = 11,
        Line4b24 = 12,
        Line4b25 = 13,
        /// <summary>
        /// Line5 is 14 and not 5, because Line4a and the nine Line4b members take the numbers 4 to
        /// 13.
        /// </summary>
        Line5 = 14,
        Line6 = 15,
        // Names the callers use for the members above.
        Others = Line6
    }
}
