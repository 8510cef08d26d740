/*
 * Links a fleet to a consignment item line, with a deleted marker, the previous fleet ID and a
 * fleet number.
 */
namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentFleet
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long CNItemLineID { get; set; }
        public long FleetID { get; set; }
        public bool _Deleted { get; set; }
        public long _PrevFleetID { get; set; }
        public string _FleetNo { get; set; } = "";
    }

}
