/*
 * Add starts at 1, so the rest count on from it: AddTimes is 2 and Count is 8.
 */
namespace LANTAVIA.Enums;

public enum enumSummaryType
{
    Add = 1,
    AddTimes,
    Average,
    AverageTimes,
    Custom,
    CustomTime,
    TotalWord,
    Count
}
