/*
 * Names the field that a uniqueness check inspects, each written as Entity_Field and numbered from
 * 0 to 7 with no gaps, so a new field would take 8.
 */
namespace LANTAVIA.Enums
{
    public enum eUniqueFieldWarningFieldToCheck
    {
        CustomerOrder_Reference = 0,
        CustomerOrder_CustomerReference = 1,
        StockOrder_Reference = 2,
        StockOrder_CustomerReference = 3,
        StockOrder_DeliveryDocketNumber = 4,
        Consignment_ConsignmentReference = 5,
        Consignment_CustomerReference = 6,
        Consignment_JobReference = 7
    }
}
