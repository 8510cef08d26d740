/*
 * Holds how much of one cash receipt is applied to one document, split into amount paid, discount,
 * adjustments and withholding tax, plus document details in the underscore members.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Allocation of a cash receipt to one document.
    /// </summary>
    public class cls_FMS_CashReceiptsLines
    {
        /// <summary>
        /// Adjustments, AmountPaid, DiscountAllowed and _OpeningBalance are decimal, while
        /// WithholdingTaxAmount, _ClosingBalance and _OriginalAmount are double, so totals across
        /// them need explicit conversion.
        /// </summary>
        public decimal Adjustments { get; set; }
        public decimal AmountPaid { get; set; }
        public decimal DiscountAllowed { get; set; }
        public long DocRefID { get; set; }
        public long DocRefTypeID { get; set; }
        public double WithholdingTaxAmount { get; set; }
        public double _ClosingBalance { get; set; }
        public long _DebtorID { get; set; }
        public string _DocType { get; set; } = "";
        public DateTime _DocumentDate { get; set; }
        public string _DocumentNo { get; set; } = "";
        public DateTime _DueDate { get; set; }
        public decimal _OpeningBalance { get; set; }
        public double _OriginalAmount { get; set; }
        public DateTime _OriginalDate { get; set; }
        public string _Reference { get; set; } = "";
    }
}
