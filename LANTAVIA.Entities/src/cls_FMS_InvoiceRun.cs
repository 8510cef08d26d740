/*
 * Describes one invoice run: its run date, its FromDate and UpToDate bounds, its number, type and
 * user, and whether it has been invoiced.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Invoice run (FMS_InvoiceRun table).
    /// </summary>
    public class cls_FMS_InvoiceRun
    {
        public long ID { get; set; }
        public DateTime FromDate { get; set; }
        public YesNoType Invoiced { get; set; }
        public DateTime RunDate { get; set; }
        public string RunNo { get; set; } = "";
        public long RunTypeID { get; set; }
        public DateTime UpToDate { get; set; }
        public long UserID { get; set; }
    }
}
