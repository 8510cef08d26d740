/*
 * Carries reservation search filters: reservation, record and parent IDs, a date range, and status
 * IDs for active and signed-out reservations and for destroyed records.
 */
namespace LANTAVIA.Entities
{
    public class cls_RMS_ReservationSearchCriteria
    {
        public long lReservationID { get; set; }
        public long lRecordID { get; set; }
        public long lParentID { get; set; }
        public DateTime dteFromDate { get; set; }
        public DateTime dteToDate { get; set; }
        public long lResStatusID_Active { get; set; }
        public long lResStatusID_SignedOut { get; set; }
        public long lRecStatusID_Destroyed { get; set; }
    }
}
