/*
 * Records one batch and bin allocation under a pick job line: product, grade, use-by and
 * manufacture dates, serial batch, bin location and quantities.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_MFG_PickJobBatchBin
    {
        // --- Fields from MFG_PickJobBatchBin table ---
        public Int64 ID { get; set; }
        public Int64 PickJobID { get; set; }
        public Int64 PickJobLineID { get; set; }
        public Int64 ProductID { get; set; }
        public Int64 GradeID { get; set; }
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public string SerialBatch { get; set; } = "";
        public Int64 BinLocationID { get; set; }
        /// <summary>
        /// Quantity and SOHQuantity are separate doubles, and nothing here checks one against the
        /// other.
        /// </summary>
        public double Quantity { get; set; }
        public double SOHQuantity { get; set; }
        public Int64 ProdWHBatchBinID { get; set; }
    }
}
