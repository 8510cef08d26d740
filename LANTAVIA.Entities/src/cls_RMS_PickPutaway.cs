/*
 * Ties a record to a pick or putaway entry, with enum type and status plus pick type and record
 * status IDs.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_RMS_PickPutaway
    {
        public long ID { get; set; }
        public long RecordID { get; set; }
        public eRMS_PickPutawayType PickPutAwayType { get; set; }
        public long PickTypeID { get; set; }
        public eRMS_PickPutawayStatus Status { get; set; }
        public long RecStatusID { get; set; }
    }
}
