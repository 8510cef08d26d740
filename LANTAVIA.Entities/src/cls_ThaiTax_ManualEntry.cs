/*
 * Holds one manually keyed tax entry with its own tax number, GL period, tax and tax-free amounts,
 * source document details, counterparty, and the user and time of the last update.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [ThaiTax_ManualEntry] table.
    /// </summary>
    public class cls_ThaiTax_ManualEntry
    {
        public long ID { get; set; }
        public string ManualTaxNo { get; set; } = "";
        public long GLPeriodID { get; set; }
        /// <summary>
        /// A plain int here, whereas cls_ThaiTax_Detail uses the eThaiTaxCategory enum for its
        /// field of the same name.
        /// </summary>
        public int TaxCategory { get; set; }
        public long TaxCodeID { get; set; }
        public decimal GrossAmount { get; set; }
        public decimal NetAmount { get; set; }
        /// <summary>
        /// Stored as double, unlike the decimal gross and net amounts.
        /// </summary>
        public double TaxAmount { get; set; }
        public double Percentage { get; set; }
        public double TaxFreeAmount { get; set; }
        public long TaxFreeCodeID { get; set; }
        public long DocTypeID { get; set; }
        public string DocNo { get; set; } = "";
        public DateTime DocDate { get; set; }
        public string RefCode { get; set; } = "";
        public string RefName { get; set; } = "";
        public string TaxIDCode { get; set; } = "";
        public string Description { get; set; } = "";
        public long UserID { get; set; }
        public DateTime LastUpdated { get; set; }
    }
}
