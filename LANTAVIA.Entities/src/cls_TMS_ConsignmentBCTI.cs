/*
 * Records one BCTI entry for a consignment and debtor: proposed and payment amounts as doubles,
 * invoice and file dates, reference and invoice number, a consign credit ID, a Reconciled flag and
 * a _RemittanceFound flag.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentBCTI
    {

        #region Variables Region
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long DebtorID { get; set; }
        public double BCTI_ProposedAmt { get; set; }
        public double BCTI_PaymentAmt { get; set; }
        public DateTime BCTI_InvoiceDate { get; set; }
        public DateTime BCTI_FileDate { get; set; }
        public string BCTI_Reference { get; set; } = "";
        public string BCTI_InvoiceNo { get; set; } = "";
        public long ConsignCreditID { get; set; }
        public YesNoType Reconciled { get; set; }
        public YesNoType _RemittanceFound { get; set; }
        #endregion

    }
}
