/*
 * Data record for a credit against a consignment: debtor, date, scope, invoice reference, reason,
 * customer reference, notes, subtotal, tax and total, status, audit fields, a credit number,
 * credit lines, a debtor object and a scope parameter object.
 */
using System;

using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentCredit
    {
        public Int64 ID { get; set; }
        public Int64 DebtorID { get; set; }
        public DateTime CreditDate { get; set; }
        public Int64 CreditScopeID { get; set; }
        public Int64 InvoiceRefID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public Int64 CreditReasonID { get; set; }
        public String CustomerReference { get; set; } = "";
        public String Notes { get; set; } = "";
        public Decimal SubTotal { get; set; }
        public Decimal Tax { get; set; }
        public Decimal Total { get; set; }
        public Int64 StatusID { get; set; }
        public DateTime LastUpdated { get; set; }
        public Int64 EnteredByUserID { get; set; }
        public String ConsignCreditNo { get; set; } = "";
        /// <summary>
        /// No initializer, so null until assigned, unlike Debtor and _CreditScope, which start as
        /// new empty objects.
        /// </summary>
        public cls_TMS_ConsignmentCreditLine[] ConsignmentCreditLines { get; set; }
        public cls_Debtor Debtor { get; set; } = new cls_Debtor(); 
        public cls_Param _CreditScope { get; set; } = new cls_Param();
    }
}
