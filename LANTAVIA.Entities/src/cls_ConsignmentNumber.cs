/*
 * Data record for one consignment number issued to a sender-receiver and creditor, carrying its
 * date, amount, status, run and type ids, a prompt-payment link, and who changed, wrote and
 * created it.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_ConsignmentNumber
    {
        public Int64 ID { get; set; }
        public Int64 SenderReceiverID { get; set; }
        public Int64 CreditorID { get; set; }
        public DateTime ConsignmentNumberDate { get; set; }
        public String ConsignmentNo { get; set; } = ""; 
        public Int64 StatusID { get; set; }
        public Decimal Amount { get; set; }
        public Int64 StatusChangedBy { get; set; }
        public Int64 WrittenBy { get; set; }
        public DateTime WrittenTxnDate { get; set; }
        public DateTime CreatedDate { get; set; }
        public Int64 CreatedBy { get; set; }
        public Int64 ConsignmentNumberRunID { get; set; }
        public Int64 ConsignmentNumberTypeID { get; set; }
        public Int64 PromptPaymentID { get; set; }
        /// <summary>
        /// An Int32 value rather than a YesNoType flag.
        /// </summary>
        public Int32 RemittanceNotPrint { get; set; }
        /// <summary>
        /// Independent of StatusID; assigning it does not change StatusID.
        /// </summary>
        public Int64 _NewStatusID { get; set; }
    }
}
