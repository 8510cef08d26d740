/*
 * Tracks one job operation's external quantities as ready, offsite, processed and surplus doubles,
 * with a required date. Nothing here keeps these counts consistent with each other.
 */
using System;
namespace LANTAVIA.Entities
{
    public class cls_MFG_JobExtMovement
    {
        public long ID { get; set; }

        public long JobID { get; set; }

        public long OperationID { get; set; }

        public double ReadyQty { get; set; }

        public double OffsiteQty { get; set; }

        public double ProcessedQty { get; set; }

        public double SurplusQty { get; set; }

        public DateTime DateRequired { get; set; }
    }
}
