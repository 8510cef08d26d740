/*
 * Holds one cost update header as a plain property bag. It carries identifying and filter values,
 * YesNoType display switches, customer settings, a material cost percentage and the array of its
 * child lines. It contains no logic, so callers fill and read the properties directly.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_CostUpdate
    {
        // --- Fields from MFG_CostUpdate table ---
        public Int64 ID { get; set; }
        /// <summary>
        /// Initialised to an empty string, so it reads as "" rather than null until it is assigned.
        /// UpdateNo below works the same way.
        /// </summary>
        public string FolioNo { get; set; } = "";
        /// <summary>
        /// DateTime properties without an initializer start at DateTime.MinValue until they are
        /// set.
        /// </summary>
        public DateTime CostDate { get; set; }
        public Int64 ReportGroupID { get; set; }
        public Int64 ProductGroupID { get; set; }
        public Int64 ProductID { get; set; }
        public DateTime UpdatedSinceDate { get; set; }
        public int ManufactSinceFlag { get; set; }
        public DateTime LastUpdated { get; set; }
        public Int64 LastUserID { get; set; }
        public int DefaultMethod { get; set; }
        public YesNoType ShowTheoryCols { get; set; }
        public YesNoType ShowLastActualCols { get; set; }
        public YesNoType ShowAverageCols { get; set; }
        public YesNoType ShowVarianceCols { get; set; }
        public YesNoType ShowMaterial { get; set; }
        public YesNoType ShowLabour { get; set; }
        public YesNoType ShowOverhead { get; set; }
        public YesNoType ShowExternal { get; set; }
        public YesNoType ShowPackaging { get; set; }
        public YesNoType ShowTotal { get; set; }
        public YesNoType FormulaFlag { get; set; }
        public YesNoType CustomerCostFlag { get; set; }
        public Int64 CustomerID { get; set; }
        public YesNoType CustomerStockOnly { get; set; }
        public double AddPercToMaterialCost { get; set; }
        public string UpdateNo { get; set; } = "";
        /// <summary>
        /// Has no initializer, so it stays null until a caller assigns an array. Check for null
        /// before iterating it.
        /// </summary>
        public cls_MFG_CostUpdateLine[] MFGCostUpdateLines { get; set; }
    }
}
