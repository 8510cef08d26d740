/*
 * Plain voucher record: type, face value and remaining value, issue, expiry and creation dates,
 * user and employee, an active flag and a voucher number. _AutoNumber is an underscore-prefixed
 * working flag, and VoucherNo starts empty rather than null.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_Vouchers
    {
        public long ID { get; set; }
        public long VoucherTypeID { get; set; }
        public double VoucherValue { get; set; }
        public DateTime IssueDate { get; set; }
        public DateTime ExpiryDate { get; set; }
        public double RemainingValue { get; set; }
        public DateTime CreatedDate { get; set; }
        public long UserID { get; set; }
        public long EmployeeID { get; set; }
        public DateTime LastUpdated { get; set; }
        public YesNoType Active { get; set; }
        public bool _AutoNumber { get; set; }
        public string VoucherNo { get; set; } = "";

    }
}
