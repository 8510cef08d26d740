/*
 * Holds one product line of a batch pick job, with its needed, pending and stock-on-hand
 * quantities and the batch-bin rows allocated to it. cls_VALLATRO_BatchPickJob.Clone calls Clone
 * for each line. Clone deep-copies the rows by cloning each one into a fresh list, so changes to a
 * cloned job's bin rows leave the original untouched.
 */
using System.Collections.Generic;
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchPickJobLine
    {
        //Fields of Batch Pick Job Product Line. Ref: LANTAVIA_VALLATRO_BatchPickJobLine
        public long ID { get; set; } = 0;
        public long BatchPickJobID { get; set; } = 0;
        public string LineNumber { get; set; } = "";
        public long ProductID { get; set; } = 0;
        public long ProductUOMID { get; set; } = 0;
        public Double Quantity { get; set; } = 0;
        public Double SOHQuantity { get; set; } = 0;
        public int IsPackaging { get; set; } = 0;
        public int IsPrePack { get; set; } = 0;
        public Double NeededQty { get; set; } = 0;
        public Double NeededSOHQty { get; set; } = 0;
        public Double PendingQty { get; set; } = 0;
        public string MixName { get; set; } = "";
        public decimal _UOMConvQty { get; set; } = 0;
        public YesNoType _ProductNonInv { get; set; } = YesNoType.No;
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public long _BinLocationID { get; set; } = 0;
        public long _TraceabilityID { get; set; } = 0;
        /// <summary>
        /// Unlike the other members, this is a public field rather than a property. It starts as an
        /// empty list, so new lines can take rows at once.
        /// </summary>
        public List<cls_VALLATRO_BatchPickJobBatchBin> BatchBinLines = new List<cls_VALLATRO_BatchPickJobBatchBin>();
        public cls_VALLATRO_BatchPickJobLine Clone()
        {
            cls_VALLATRO_BatchPickJobLine NewClass = (cls_VALLATRO_BatchPickJobLine)MemberwiseClone();
            // MemberwiseClone copied only the reference to this line's list, so without a new list
            // the cloned rows would also be added to the original line.
            NewClass.BatchBinLines = new List<cls_VALLATRO_BatchPickJobBatchBin>();
            foreach (cls_VALLATRO_BatchPickJobBatchBin BatchBin in BatchBinLines)
            {
                NewClass.BatchBinLines.Add(BatchBin.Clone());
            }
            return NewClass;
        }
    }
}
