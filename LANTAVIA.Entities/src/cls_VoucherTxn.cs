/*
 * Plain record of one voucher transaction: the voucher, a transaction type and type ID, a value
 * and date, and the user and employee involved, with no sync attributes.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_VoucherTxn
    {
        public long ID { get; set; }
        public long VoucherID { get; set; }
        public int TxnType { get; set; }
        public long TxnTypeID { get; set; }
        public double TxnValue { get; set; }
        public DateTime TxnDate { get; set; }
        public long UserID { get; set; }
        public long EmployeeID { get; set; }

    }
}
