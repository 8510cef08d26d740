/*
 * Two paper layouts numbered from 1, so the default zero names neither.
 */
namespace LANTAVIA.Enums;

public enum enumPaperLayoutType
{
    PORTRAIT    = 1,
    LANDSCAPE   = 2,
}
