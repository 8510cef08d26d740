/*
 * Describes one carriage of a storage unit by carriage number, carriage type and aisle number,
 * with availability starting as Yes.
 */
using LANTAVIA.Entities;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_RMS_StorageUnitLines
    {
        public Int64 ID { get; set; }
        public Int64 StorageUnitID { get; set; }
        public System.Int32 CarriageNo { get; set; }
        public eRMS_CarriageType CarriageType { get; set; }
        public YesNoType Available { get; set; } = YesNoType.Yes;
        public System.Int32 AisleNo { get; set; }
    }
}
