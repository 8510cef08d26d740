/*
 * Bundles the inputs of one status change: process mode, record and reservation IDs, location,
 * warehouse, sign-out, due date, new statuses, transaction type, flags for descendants and picked
 * items, previous record status and pick or putaway type.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_RMS_StatusUpdate
    {
        public eRMS_ProcessMode ProcessMode { get; set; }
        public long RecordID { get; set; }
        public long ReservationID { get; set; }
        public long ParentResID { get; set; }
        public long LocationID { get; set; }
        public long WarehouseID { get; set; }
        public long SignoutID { get; set; }
        public DateTime DueDate { get; set; }
        public long RecStatusID { get; set; }
        public long ResStatusID { get; set; }
        public eRMS_TransactionType TransactionType { get; set; }
        /// <summary>
        /// The three bool flags start false.
        /// </summary>
        public bool ProcessDescendants { get; set; }
        public bool PutawayDescendants { get; set; }
        public bool IncludePickedForPutaway { get; set; }
        public long PrevRecStatusID { get; set; }
        public eRMS_PickPutawayType PickPutawayType { get; set; }
    }
}
