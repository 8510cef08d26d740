/*
 * Holds one tax detail line for a GL period: its category, tax code, amounts and percentage, the
 * source document and counterparty, yes/no flags and a status.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [ThaiTax_Detail] table.
    /// </summary>
    public class cls_ThaiTax_Detail
    {
        public long ID { get; set; }
        public long GLPeriodID { get; set; }
        public eThaiTaxCategory TaxCategory { get; set; }
        public long TaxCodeID { get; set; }
        /// <summary>
        /// Gross and net amounts are decimal while TaxAmount and Percentage below are double, so
        /// arithmetic that mixes them needs an explicit cast.
        /// </summary>
        public decimal GrossAmount { get; set; }
        public decimal NetAmount { get; set; }
        public double TaxAmount { get; set; }
        public double Percentage { get; set; }
        public long DocTypeID { get; set; }
        public long DocID { get; set; }
        /// <summary>
        /// DocDate and TxnDate are separate DateTime values; both stay DateTime.MinValue until set.
        /// </summary>
        public DateTime DocDate { get; set; }
        public long RefID { get; set; }
        public string RefCode { get; set; } = "";
        public string RefName { get; set; } = "";
        public string TaxIDCode { get; set; } = "";
        public string CompBranch { get; set; } = "";
        public DateTime TxnDate { get; set; }
        public YesNoType Claimable { get; set; }
        public YesNoType Individual { get; set; }
        public YesNoType Overseas { get; set; }
        public ePNDType PNDType { get; set; }
        public eThaiTaxStatus Status { get; set; }
        public long ReplDetailID { get; set; }
        public string Notes { get; set; } = "";
        /// <summary>
        /// A plain bool that starts false.
        /// </summary>
        public bool _OrigUpdated { get; set; }
    }
}
