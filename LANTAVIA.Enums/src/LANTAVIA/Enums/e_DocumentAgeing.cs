/*
 * Picks how a document's age is counted; None is 0, the default.
 */
namespace LANTAVIA.Enums
{
    public enum e_DocumentAgeing
    {
        None = 0,
        TermsOnly = 1,
        TermsThenEOM = 2,
        EOMThenTerms = 3
    }
}
