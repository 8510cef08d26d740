/*
 * Holds one batch pick job's header values together with its product lines and finished-product
 * rows, and gives a Clone that copies the job so the copy can be edited separately. Clone first
 * copies every member with MemberwiseClone. It then rebuilds PickJobLines by cloning each line,
 * and each line clones its own batch-bin rows. FinishedProducts gets a new list, but that list
 * holds the same row objects as the original. So edits to a cloned line stay in the copy, while
 * edits to a finished-product row show in both jobs, and _dtvOutstanding and _BatchCard stay
 * shared.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchPickJob
    {
        //Fields of Batch Pick Job. Ref: LANTAVIA_VALLATRO_BatchPickJob
        public long ID { get; set; } = 0;
        public string PickNumber { get; set; } = "";
        public long BatchCardID { get; set; } = 0;
        public DateTime PickDate { get; set; } = DateTime.MinValue;
        public long EnteredByID { get; set; } = 0;
        public DateTime EnteredDate { get; set; } = DateTime.MinValue;
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; } = DateTime.MinValue;
        public long LastUserID { get; set; } = 0;
        public long WarehouseID { get; set; } = 0;
        public long StatusID { get; set; } = 0;
        public double PickQty { get; set; } = 0;
        public int OutstandingFlag { get; set; } = 1;
        public int IssueNo { get; set; } = 0;
        public YesNoType IsReversalFlag { get; set; } = YesNoType.No;
        //Properties passed outside the class for easy access.
        public System.Data.DataView _dtvOutstanding { get; set; }
        public Boolean _HasRefreshed { get; set; }
        public bool _CreateNewJob { get; set; }
        public long _PendingJobID { get; set; }
        public bool _ReservePackageNumbers { get; set; } = false;
        public bool _PackageNumbersReserved { get; set; } = false;
        public List<cls_VALLATRO_BatchPickJobLine> PickJobLines { get; set; } = new List<cls_VALLATRO_BatchPickJobLine>();
        public List<cls_VALLATRO_BatchPickJobFinProd> FinishedProducts { get; set; } = new List<cls_VALLATRO_BatchPickJobFinProd>();
        public cls_VALLATRO_BatchCard _BatchCard { get; set; } = null;
        public string _BatchNumber { get; set; } = "";
        public cls_VALLATRO_BatchPickJob Clone()
        {
            cls_VALLATRO_BatchPickJob NewClass = (cls_VALLATRO_BatchPickJob)MemberwiseClone();
            // MemberwiseClone left NewClass pointing at this job's list, so without a new list the
            // cloned lines would be appended to the original job too.
            NewClass.PickJobLines = new List<cls_VALLATRO_BatchPickJobLine>();
            foreach (cls_VALLATRO_BatchPickJobLine PJLine in this.PickJobLines)
            {
                NewClass.PickJobLines.Add(PJLine.Clone());
            }
            NewClass.FinishedProducts = new List<cls_VALLATRO_BatchPickJobFinProd>();
            foreach (cls_VALLATRO_BatchPickJobFinProd FinProd in this.FinishedProducts)
            {
                // Each row is added as is, not cloned, because cls_VALLATRO_BatchPickJobFinProd
                // has no Clone method.
                NewClass.FinishedProducts.Add(FinProd);
            }
            return NewClass;
        }
    }
}
