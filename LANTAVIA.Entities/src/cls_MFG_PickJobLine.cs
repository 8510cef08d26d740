/*
 * One product line of a pick job. Its batch and bin lines live in BatchBinLines, which starts as
 * an empty list so callers can Add without creating it.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Product line of a manufacturing pick job (MFG_PickJobLine table) with its batch/bin lines.
    /// </summary>
    public class cls_MFG_PickJobLine
    {
        public long ID { get; set; }
        public List<cls_MFG_PickJobBatchBin> BatchBinLines { get; set; } = new List<cls_MFG_PickJobBatchBin>();
        public string LineNumber { get; set; } = "";
        public long PickJobID { get; set; }
        public long ProductID { get; set; }
        public long ProductUOMID { get; set; }
        /// <summary>
        /// Quantity is decimal but SOHQuantity and _UOMConvQty are double, so mixing them needs an
        /// explicit cast.
        /// </summary>
        public decimal Quantity { get; set; }
        public double SOHQuantity { get; set; }
        public long _BinLocationID { get; set; }
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public YesNoType _ProductNonInv { get; set; }
        public double _UOMConvQty { get; set; }
    }
}
