/*
 * Holds one line of a cost update: the product, two int flags and five recommended cost components
 * along with a recommended total.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_MFG_CostUpdateLine
    {
        // --- Fields from MFG_CostUpdateLine table ---
        public Int64 ID { get; set; }
        /// <summary>
        /// Named after the header's ID, but nothing here enforces that link.
        /// </summary>
        public Int64 CostUpdateID { get; set; }
        public int UpdateFlag { get; set; }
        public int ManualFlag { get; set; }
        public Int64 ProductID { get; set; }
        public double RecommMaterialCost { get; set; }
        public double RecommLabourCost { get; set; }
        public double RecommOverheadCost { get; set; }
        public double RecommExternalCost { get; set; }
        public double RecommPackagingCost { get; set; }
        /// <summary>
        /// Stored separately from the five component costs, and nothing here keeps it equal to
        /// their sum.
        /// </summary>
        public double RecommTotalCost { get; set; }
        public Int64 _CustomerID { get; set; }
    }
}
