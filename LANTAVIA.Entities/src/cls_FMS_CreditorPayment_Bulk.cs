/*
 * Describes one bulk creditor payment run as plain properties with no logic: who created, approved
 * and last updated it, the dates that bound it, its numbers and total, and one GL account ID per
 * payment method.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Bulk creditor payment run (FMS_CreditorPayment_Bulk table).
    /// </summary>
    public class cls_FMS_CreditorPayment_Bulk
    {
        public long ID { get; set; }
        public long ApprovedBy { get; set; }
        /// <summary>
        /// DateTime properties that are never set, such as ApprovedDate on an unapproved run, stay
        /// at DateTime.MinValue, the default for the type.
        /// </summary>
        public DateTime ApprovedDate { get; set; }
        /// <summary>
        /// This is one of six separate account IDs, with CreditCard_AccountID and the two
        /// DirectDebit ones, each named for a payment method.
        /// </summary>
        public long Cash_AccountID { get; set; }
        public long Cheque_Auto_AccountID { get; set; }
        public long Cheque_Manual_AccountID { get; set; }
        public long CreatedBy { get; set; }
        public DateTime CreatedDate { get; set; }
        public long CreditCard_AccountID { get; set; }
        public long CreditorGroupID { get; set; }
        public long CreditorID { get; set; }
        public long DirectDebit_EFT_AccountID { get; set; }
        public long DirectDebit_Manual_AccountID { get; set; }
        public string FolioNo { get; set; } = "";
        public DateTime InvoiceDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedBy { get; set; }
        public DateTime PaymentDate { get; set; }
        public string PaymentNo { get; set; } = "";
        public string PaymentReference { get; set; } = "";
        public DateTime PaymentsDueUptoDate { get; set; }
        public long StatusID { get; set; }
        public double TotalAmount { get; set; }
    }
}
