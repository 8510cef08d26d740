/*
 * Assigns a consignment to a delivery run at a given Sequence; IsPickup is an int, not a bool.
 */
namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentDeliveryRun
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long DeliveryRunID { get; set; }
        public int IsPickup { get; set; }
        public int Sequence { get; set; }

    }
}
