/*
 * Aggregate functions numbered 0 to 5, with NONE as the zero default.
 */
namespace LANTAVIA.Enums;

public enum enumTotalFunction
{
    NONE   = 0,
    SUM    = 1,
    AVG    = 2,
    MIN    = 3,
    MAX    = 4,
    COUNT  = 5
}
