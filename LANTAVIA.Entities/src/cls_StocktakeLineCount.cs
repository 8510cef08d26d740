/*
 * Records one count entered against a stocktake line: counted and entered quantities, unit of
 * measure, location, reference, and who entered or last changed it and when.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [StocktakeLineCount] table.
    /// </summary>
    public class cls_StocktakeLineCount
    {
        public long ID { get; set; }
        public long StocktakeID { get; set; }
        public long StocktakeLineID { get; set; }
        public double CountQty { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long UOMID { get; set; }
        public double EnteredQty { get; set; }
        public long LocationID { get; set; }
        public string Reference { get; set; } = "";
        public long _OrigStocktakeLineID { get; set; }
        /// <summary>
        /// Each new count builds its own empty cls_StocktakeLine here, so the reference is not null
        /// at construction, but nothing here ties it to StocktakeLineID.
        /// </summary>
        public cls_StocktakeLine StocktakeLine { get; set; } = new cls_StocktakeLine();
    }
}
