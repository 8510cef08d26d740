/*
 * Lists the stored document types; ThirdPartyInvoice, at 1, is the only one.
 */
namespace LANTAVIA.Enums
{
    public enum e_DocumentStorage_DocType
    {
        ThirdPartyInvoice = 1,
    }
}
