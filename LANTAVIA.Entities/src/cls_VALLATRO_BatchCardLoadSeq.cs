/*
 * Holds one load sequence entry for a batch card part used: its order number, quantities picked,
 * used and output, start and end times, yes/no state flags, split link and audit fields.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Load sequence entry of a batch card (VALLATRO_BatchCardLoadSeq table).
    /// </summary>
    public class cls_VALLATRO_BatchCardLoadSeq
    {
        public long ID { get; set; }
        public long BatchCardPartsUsedID { get; set; }
        public YesNoType BatchHasBeenSplit { get; set; }
        public YesNoType DoNotLoad { get; set; }
        public DateTime EndTime { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public YesNoType LoadFullyUsed { get; set; }
        /// <summary>
        /// Quantities are double throughout this class.
        /// </summary>
        public double OutputQty { get; set; }
        public long OutputUOMID { get; set; }
        public double Quantity { get; set; }
        public YesNoType ReadyToLoad { get; set; }
        public double SeqPickedQty { get; set; }
        /// <summary>
        /// A plain int position; uniqueness is not enforced here.
        /// </summary>
        public int Sequence { get; set; }
        public double SeqUsedQty { get; set; }
        public long SplitOriginalID { get; set; }
        public DateTime StartTime { get; set; }
        public YesNoType ThisLoadComplete { get; set; }
        public double UsedForOutputQty { get; set; }
        /// <summary>
        /// A separate copy field beside SeqUsedQty; nothing here keeps the two in step.
        /// </summary>
        public double _OrigSeqUsedQty { get; set; }
    }
}
