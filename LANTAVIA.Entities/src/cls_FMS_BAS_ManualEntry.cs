/*
 * Holds one hand-entered BAS line for a period and category, with its document number, date and
 * type, reference, description, amounts, and who created it and when.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Tax amounts entered by hand for a BAS period.
    /// </summary>
    public class cls_FMS_BAS_ManualEntry
    {
        public long BASCategoryID { get; set; }
        public long BASPeriodID { get; set; }
        public long CreatedByUserID { get; set; }
        public DateTime CreatedDate { get; set; }
        public string Description { get; set; } = "";
        public DateTime DocDate { get; set; }
        public string DocNo { get; set; } = "";
        public long DocTypeID { get; set; }
        /// <summary>
        /// GrossAmount, NetAmount and GSTFreeAmount are decimal but GSTAmount is double, so adding
        /// GST to net needs an explicit conversion.
        /// </summary>
        public decimal GrossAmount { get; set; }
        public double GSTAmount { get; set; }
        public decimal GSTFreeAmount { get; set; }
        public DateTime LastUpdated { get; set; }
        public decimal NetAmount { get; set; }
        public string RefCode { get; set; } = "";
        public string RefName { get; set; } = "";
    }
}
