/*
 * Holds one reservation of a record: date range, who reserved and entered it, status, creation and
 * update times, parent reservation, and receiver details including an embedded address object.
 */
namespace LANTAVIA.Entities
{
    public class cls_RMS_Reservations
    {
        /// <summary>
        /// Both underscore flags start false.
        /// </summary>
        public bool _IsParentReservation { get; set; }
        public bool _DatesChanged { get; set; }
        public System.Int64 ID { get; set; }
        public System.Int64 RecordID { get; set; }
        public System.DateTime FromDate { get; set; }
        public System.DateTime ToDate { get; set; }
        public System.Int64 ReservedByID { get; set; }
        public System.Int64 EnteredByID { get; set; }
        public System.Int64 StatusID { get; set; }
        public System.DateTime Created { get; set; }
        public System.DateTime LastUpdated { get; set; }
        public System.Int64 UserID { get; set; }
        public System.Int64 ParentResID { get; set; }
        public Int64 ReceiverID { get; set; }
        public System.String ReceiverName { get; set; } = "";
        public System.String ReceiverContactName { get; set; } = "";
        public System.String ReceiverTelephoneNo { get; set; } = "";
        public Int64 ReceiverAddressID { get; set; }
        public Int64 ReceiverAreaID { get; set; }
        /// <summary>
        /// Defaults to 1 rather than 0.
        /// </summary>
        public int ReceiverManAddress { get; set; } = 1;
        /// <summary>
        /// Starts as a new cls_Address, so it is not null unless reassigned.
        /// </summary>
        public cls_Address ReceiverAddress { get; set; } = new cls_Address();
    }
}
