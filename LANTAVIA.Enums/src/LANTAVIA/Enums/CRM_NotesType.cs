/*
 * Numbers the three kinds of party a CRM note can belong to.
 */
namespace LANTAVIA.Enums
{
    public enum CRM_NotesType
    {
        Debtor = 0,
        Prospect = 1,
        Creditor = 2
    }
}
