/*
 * Revenue classes numbered 0 to 4, with Unknown as the zero default.
 */
namespace LANTAVIA.Enums;

public enum enumRevenueClassification
{
    Unknown         = 0,
    Interstate      = 1,
    Regional        = 2,
    Local           = 3,
    InterDepot      = 4,
}
