/*
 * Records one record's move from an old warehouse and location to a new one, with transfer and
 * completion dates, user, status, current and previous status IDs, descendant count, details,
 * parent transfer and employee.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_RMS_Transfers
    {
        // Helper fields:
        public eRMS_TransactionType _TransactionType { get; set; }
        /// <summary>
        /// The helpers start at their defaults: the enum's zero value for _TransactionType and
        /// false here.
        /// </summary>
        public bool _DescendentCompletion { get; set; }
        //
        public long ID { get; set; }
        public long RecordID { get; set; }
        public long OldWarehouseID { get; set; }
        public long NewWarehouseID { get; set; }
        public long OldLocationID { get; set; }
        public long NewLocationID { get; set; }
        public DateTime TransferDate { get; set; }
        public DateTime CompletionDate { get; set; }
        public long UserID { get; set; }
        public eRMS_TransferStatus Status { get; set; }
        public long CurStatusID { get; set; }
        public long PrevStatusID { get; set; }
        public int Descendants { get; set; }
        public string Details { get; set; } = "";
        public long ParentTfrID { get; set; }
        public long EmployeeID { get; set; }
    }
}
