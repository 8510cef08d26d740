/*
 * Rounding direction; the zero member, named Null, is the default value.
 */
namespace LANTAVIA.Enums;

public enum enumRoundingDirection
{
    Null    = 0,
    Up      = 1,
    Down    = 2
}
