/*
 * Holds one batch-and-bin allocation row under a pick job line, linked back to both the job and
 * the line, with a Clone that cls_VALLATRO_BatchPickJobLine.Clone calls for each row.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchPickJobBatchBin
    {
        //Fields of Batch Pick Job Bin Batch. Ref: LANTAVIA_VALLATRO_BatchPickJobBatchBin
        public long ID { get; set; } = 0;
        public long BatchPickJobID { get; set; } = 0;
        public long BatchPickJobLineID { get; set; } = 0;
        public long GradeID { get; set; } = 0;
        public string SerialBatch { get; set; } = "";
        public DateTime UseByDate { get; set; } = DateTime.MinValue;
        public DateTime MfgDate { get; set; } = DateTime.MinValue;
        public long BinLocationID { get; set; } = 0;
        public Double Quantity { get; set; } = 0;
        public Double SOHQuantity { get; set; } = 0;
        public long ProdWHBatchBinID { get; set; } = 0;
        public Double PendingQty { get; set; } = 0;
        public long _ProductID { get; set; } = 0;
        public string _MixName { get; set; } = "";
        public cls_VALLATRO_BatchPickJobBatchBin Clone()
        {
            // A memberwise copy is complete here because every member is a number, string or
            // DateTime, and strings are immutable, so the copy shares nothing that can change.
            return (cls_VALLATRO_BatchPickJobBatchBin)this.MemberwiseClone();
        }
    }
}
