/*
 * Pairs a work centre with a Decimal quantity and the unit it is expressed in.
 */
namespace LANTAVIA.Entities
{
    public class cls_WorkCentreQtyUOM
    {
        public long WorkCentreID { get; set; } = 0;
        public decimal Quantity { get; set; } = 0;
        public long UOMID { get; set; } = 0;
    }
}
