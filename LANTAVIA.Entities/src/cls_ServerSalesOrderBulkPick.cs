/*
 * Carries the same fields as the customer order bulk pick, plus underscore-prefixed status, slip
 * number and assigned user.
 */
namespace LANTAVIA.Entities
{
    public class cls_ServerSalesOrderBulkPick
    {
        public long ID { get; set; }
        public long BulkPickSlipID { get; set; }
        public string Notes { get; set; } = "";
        public long DispatchBinID { get; set; }
        public int ShortPickFlag { get; set; }
        public long _StatusID { get; set; }
        public string _SlipNumber { get; set; } = "";
        public long _AssignedToID { get; set; }
    }
}
