/*
 * Three modify kinds; the values jump from 1 straight to 10.
 */
namespace LANTAVIA.Enums;

public enum enumModifyType
{
    Undefined           = 0,
    BatchTraceability   = 1,
    BatchCardCompletions= 10
}
