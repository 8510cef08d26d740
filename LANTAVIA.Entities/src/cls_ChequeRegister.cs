/*
 * Plain data holder for one cheque register row, with no logic. Amount is decimal, so it carries
 * no binary rounding. User, status and run references are long IDs that start at zero. ChequeNo is
 * a string that starts empty, so leading zeros and letters are kept.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Cheque written, printed or cancelled (FMS_ChequeRegister table).
    /// </summary>
    public class cls_ChequeRegister
    {
        public long ID { get; set; }
        public decimal Amount { get; set; }
        public long BankAccountID { get; set; }
        public DateTime ChequeDate { get; set; }
        public string ChequeNo { get; set; } = "";
        public long ChequeRunID { get; set; }
        public long ChequeTypeID { get; set; }
        public long CreatedBy { get; set; }
        public DateTime CreatedDate { get; set; }
        public long CreditorID { get; set; }
        public long PromptPaymentID { get; set; }
        public int RemittanceNotPrint { get; set; }
        public long StatusChangedBy { get; set; }
        public long StatusID { get; set; }
        public long WrittenBy { get; set; }
        public DateTime WrittenTxnDate { get; set; }
    }
}
