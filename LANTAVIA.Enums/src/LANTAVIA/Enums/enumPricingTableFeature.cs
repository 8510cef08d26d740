/*
 * Single-bit features that can be combined, for example value 3 sets both; zero sets none.
 */
namespace LANTAVIA.Enums;

//NOTE: Bit Values
public enum enumPricingTableFeature
{
    Unknown        = 0,
    AllowBlanks    = 1 << 0,
    HideInactive   = 1 << 1,
}
