/*
 * Records one tyre repair with its type, depot, date, repairer, costs, kilometres, retread count,
 * status and audit fields.
 */
using System;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_TyreRepairs
    {
        #region property declarations
        public long ID { get; set; }
        /// <summary>
        /// Starts at the enum's zero value until set.
        /// </summary>
        public eTyreRepairType RepairType { get; set; }
        public long TyreID { get; set; }
        public long DepotID { get; set; }
        public DateTime RepairDate { get; set; }
        public string RepairNo { get; set; } = "";
        public string Repairer { get; set; } = "";
        public string Description { get; set; } = "";
        public DateTime EnteredDate { get; set; }
        public DateTime LastUpdatedDate { get; set; }
        public long EnteredBy { get; set; }
        public long LastUpdatedBy { get; set; }
        public long EmployeeID { get; set; }
        public long CreditorID { get; set; }
        public long InvoiceID { get; set; }
        /// <summary>
        /// RepairCost and OtherCost are separate doubles; nothing here sums them.
        /// </summary>
        public double RepairCost { get; set; }
        public double OtherCost { get; set; }
        public double CaseKms { get; set; }
        public double RetreadKms { get; set; }
        public int RetreadCount { get; set; }
        public long StatusID { get; set; }

        /// <summary>
        /// Same types as RepairType and StatusID, so each can be compared with its _Orig_
        /// counterpart directly; nothing here sets them.
        /// </summary>
        public eTyreRepairType _Orig_RepairType { get; set; }
        public long _Orig_StatusID { get; set; }
        #endregion
    }
}
