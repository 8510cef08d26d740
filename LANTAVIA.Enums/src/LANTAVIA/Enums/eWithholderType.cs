/*
 * Tells whether the withholder is a person (1) or a company (2).
 */
namespace LANTAVIA.Enums
{
    public enum eWithholderType
    {
        Personal = 1,
        Company = 2
    }
}
