using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Bank deposit of cash receipts.
    /// </summary>
    public class cls_FMS_BankDeposit
    {
        public long BankAccountID { get; set; }
        public string DepositNo { get; set; } = "";
        public long UserID { get; set; }
        public long[] _CashReceiptIDs { get; set; } = new long[0];
    }
}
