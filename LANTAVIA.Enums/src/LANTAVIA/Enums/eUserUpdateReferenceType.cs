/*
 * Groups update references by tens: a header takes a round ten and its line takes the next number,
 * as 40 and 41.
 */
namespace LANTAVIA.Enums
{
    public enum eUserUpdateReferenceType
    {
        Undefined = 0,
        VALLATRO_QA_AnswersHeader = 10,
        VALLATRO_QA_AnswersLine = 11,
        VALLATRO_QC_IntervalHeader = 20,
        VALLATRO_QC_IntervalLine = 21,
        VALLATRO_QA_PositiveReleaseHeader = 30,
        TMS_QA_AnswersHeader = 40,
        TMS_QA_AnswersLine = 41,
    }
}
