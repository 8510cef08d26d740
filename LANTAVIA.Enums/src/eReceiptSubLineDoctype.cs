/// <summary>
/// Document type behind a receipt sub-line, numbered one to nine, with no zero member.
/// </summary>
public enum eReceiptSubLineDoctype
{
    Consignment         = 1,
    CustomerOrder       = 2,
    StockOrder          = 3,
    ServiceCharge       = 4,
    ServiceCredit       = 5,
    CreditNote          = 6,
    DebtorJournal       = 7,
    InitialSubLines     = 8,
    CNCredit            = 9        
}
