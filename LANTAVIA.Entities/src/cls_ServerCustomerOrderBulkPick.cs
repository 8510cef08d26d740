/*
 * Holds a bulk pick slip entry with notes, dispatch bin and an int short-pick flag.
 */
namespace LANTAVIA.Entities
{
    public class cls_ServerCustomerOrderBulkPick
    {
        public long ID { get; set; }
        public long BulkPickSlipID { get; set; }
        public string Notes { get; set; } = "";
        public long DispatchBinID { get; set; }
        public int ShortPickFlag { get; set; }
    }
}
