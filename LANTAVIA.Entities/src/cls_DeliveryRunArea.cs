/*
 * Links a delivery run to one pickup/delivery area, with a deletion marker.
 */
namespace LANTAVIA.Entities
{
    public class cls_DeliveryRunArea
    {
        public long ID { get; set; }
        public long DeliveryRunID { get; set; }
        public long PickupDeliveryAreaID { get; set; }
        public bool _IsDeleted { get; set; }
    }
}
