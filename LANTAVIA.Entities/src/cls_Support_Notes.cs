/*
 * Aggregates one support note: its transaction number and dates, debtor and contacts, allocation
 * and classification IDs, free-text descriptions, charge and invoice figures, and reminder counts.
 * Child data hangs off it as an incident detail object, arrays of lines, follow-up history and
 * status history, and a dictionary of tasks keyed by long. Clone gives a shallow copy that shares
 * all of these child objects with the original.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_Support_Notes
    {
        public long ID { get; set; }
        public string TxnNo { get; set; } = "";
        /// <summary>
        /// TxnDate and TxnTime are separate non-nullable DateTime values, so an unset one reads as
        /// DateTime.MinValue.
        /// </summary>
        public DateTime TxnDate {  get; set; }
        public DateTime TxnTime { get; set; }
        public DateTime EnteredDate { get; set; }
        public DateTime EstCompDate {get; set; }
        public DateTime CompletedDate { get; set; }
        public long DebtorID { get; set; }
        public string Contact { get; set; } = "";
        public string SupplierContact { get; set; } = "";
        public string ReportedBy { get; set; } = "";
        public long AllocatedToID {  get; set; }
        public long FollowUpByID {  get; set; }
        public string CustReference { get; set; } = "";
        public long CategoryID { get; set; }    
        public long PriorityID { get; set; }
        public long ClassID { get; set; }
        public long StatusID { get; set; }  
        public long FinStatusID { get; set; }

        public string ModDescription { get; set; } = "";
        public string ModDetailDescription { get; set; } = "";
        public string NoteDescription { get; set; } = "";
        public string FollowUpDescription { get; set; } = "";
        public string Detail {  get; set; } = "";
        public string FixDetail {  get; set; } = "";
        public string SpecificationDoc {  get; set; } = "";

        /// <summary>
        /// Money and TotalHrs use decimal, but ChargeHrs is a double, so combining the two needs an
        /// explicit conversion.
        /// </summary>
        public decimal TotalHrs { get; set; }
        /// <summary>
        /// These int flags have no range check here; ChargeableFlag is set to 0 explicitly, which
        /// is the same as the default of the others.
        /// </summary>
        public int ChargeableFlag { get; set; } = 0;
        public int EmailedToLP {  get; set; }
        public int ChargeByFlag { get; set; }
        public int SingleUnitChargeFlag {  get; set; }
        public int EffectPeriodicSupportFlag { get; set; }
        public double ChargeHrs { get; set; }
        public decimal ChargeRate { get; set; }
        public decimal ChargeSub { get; set; }
        public decimal ChargeGST { get; set; }
        public decimal ChargeAmt { get; set; }
        public decimal SupportIncAmount {  get; set; }
        public long InvoiceID {  get; set; }
        public decimal InvoiceTotal { get; set; }
        public DateTime InvoiceDate { get; set; }
        public string InvoiceDesc { get; set; } = "";
        public string ExternalSysLink {  get; set; } = "";
        public string ExternalSysEmailLink {  get; set; } = "";
        public string StatusNote {  get; set; } = "";
        public DateTime FollowupDate { get; set; }

        public DateTime CreatedDateTime { get; set; }
        public DateTime LastUpdated {  get; set; }
        public long CreatedByUserID {  get; set; }
        public long LastUpdatedByUserID { get; set; }

        public long NumRemindersSent { get; set; }
        public DateTime LastReminderSent { get; set; }
        public int EmailedToTRL {  get; set; }

        /// <summary>
        /// These two dates sit beside EstCompDate and FollowupDate; this class never assigns them,
        /// so they stay DateTime.MinValue unless set.
        /// </summary>
        public DateTime _OldEstCompDate { get; set; }
        public DateTime _OldFollowupDate { get; set; }

        /// <summary>
        /// IncidentDetail and SupportTasks start as new, empty objects, while the three arrays have
        /// no initializer and are null until assigned.
        /// </summary>
        public cls_SupportIncidentDetail IncidentDetail { get; set; } = new cls_SupportIncidentDetail ();
        public cls_SupportLine[] SupportLines { get; set; }
        public cls_SupportFollowUpHistory[] SupportFollowUpHistory { get; set; }
        public cls_SupportStatusHistory[] SupportStatusHistory { get; set;}
        public Dictionary<long,cls_SupportTask> SupportTasks { get; set; } = new Dictionary<long,cls_SupportTask>();

        /// <summary>
        /// MemberwiseClone copies every field by value, so the clone has its own ID, strings,
        /// numbers and dates. IncidentDetail, the arrays and the SupportTasks dictionary are the
        /// same objects as in the original, so changing a task through the clone also changes it in
        /// the source.
        /// </summary>
        public cls_Support_Notes Clone() 
        {
            // The as cast cannot give null here, because MemberwiseClone returns an object of the
            // same runtime type as this.
            return this.MemberwiseClone() as cls_Support_Notes;
        }
    }
}
