/*
 * Holds the gross, GST and net amounts of one document for a BAS period and category, with the
 * document's date, type, ID and reference. The three amounts are set independently, not derived
 * from each other.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Tax amounts of one document in a BAS period.
    /// </summary>
    public class cls_FMS_BAS_Detail
    {
        public long BASCategoryID { get; set; }
        public long BASPeriodID { get; set; }
        public DateTime DocDate { get; set; }
        public long DocID { get; set; }
        public long DocTypeID { get; set; }
        public double GrossAmount { get; set; }
        public double GSTAmount { get; set; }
        public double NetAmount { get; set; }
        public string RefCode { get; set; } = "";
        public string RefName { get; set; } = "";
    }
}
