/*
 * Records one completion entry against a job: date, quantity, warehouse and bin, use-by date, who
 * entered it, and a comment.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_JobCompleteLine
    {
        #region Table fields
        public long ID { get; set; }
        public DateTime CompleteDate { get; set; }
        public long WarehouseID { get; set; }
        public double Quantity { get; set; }
        public DateTime UseByDate { get; set; }
        public long BinLocationID { get; set; }
        public long UserID { get; set; }
        public long EmployeeID { get; set; }
        public DateTime EnteredDate { get; set; }
        public long JobID { get; set; }
        public string Comment { get; set; } = "";
        #endregion

        #region Helper fields
        /// <summary>
        /// SerialBatch is a public field, not a property, so reflection or data binding that reads
        /// only properties will not see it.
        /// </summary>
        public String SerialBatch = "";
        public long _NewID { get; set; }
        #endregion
    }
}
