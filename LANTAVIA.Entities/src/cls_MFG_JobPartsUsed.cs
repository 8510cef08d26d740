/*
 * Records one part used on a job, with product, unit, grade, dates, work centre, serial or batch
 * text, and picked and used quantities as decimals. _NonInventoryItem and _ReasonID carry extra
 * working values.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_JobPartsUsed
    {
        public long ID { get; set; }
        public long JobID { get; set; }
        public long ProductID { get; set; }
        public long UOMID { get; set; }
        public long GradeID { get; set; }
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public decimal PickedQty { get; set; }
        public decimal UsedQty { get; set; }
        public long WorkCentreID { get; set; }
        public String SerialBatch { get; set; } = "";

        #region Misc variables

        public YesNoType _NonInventoryItem { get; set; }

        public long _ReasonID { get; set; }

        #endregion
    }
}
