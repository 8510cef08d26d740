/*
 * Revenue kinds 0 to 3; Interstate here is 3, not 1 as in enumRevenueClassification.
 */
namespace LANTAVIA.Enums;

public enum enumRevenueType
{
    Unknown         = 0,
    Pickup          = 1,
    Delivery        = 2,
    Interstate      = 3
}
