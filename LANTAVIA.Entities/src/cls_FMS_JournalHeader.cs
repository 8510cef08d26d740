/*
 * Carries one GL journal with its lines, and in _DistributionDetail the distribution lines built
 * for it, along with two nested enums of parameter values. Active starts as Yes, the arrays start
 * empty rather than null, and Clone gives a shallow copy.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL journal (FMS_JournalHeader table) with its lines.
    /// </summary>
    public class cls_FMS_JournalHeader
    {
        /// <summary>
        /// Value looked up in NumField1 of the JOURNAL_TYPE parameter group.
        /// </summary>
        public enum eJournalTypeName
        {
            Adjustment = 1
        }

        /// <summary>
        /// Value looked up in NumField1 of the JOURNAL_REVIEW_PROCESS_STATUS parameter group.
        /// </summary>
        public enum eReviewProcessStatusName
        {
            Follow = 1
        }

        public long ID { get; set; }
        /// <summary>
        /// This is the only property here given a non-default starting value; every other YesNoType
        /// property starts at the enum's zero value.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public decimal Amount { get; set; }
        public long ApprovedByID { get; set; }
        public DateTime ApprovedDate { get; set; }
        public string BatchNo { get; set; } = "";
        public long CreatedByID { get; set; }
        public DateTime CreatedDate { get; set; }
        public string FolioNo { get; set; } = "";
        public long GL_PeriodID { get; set; }
        public YesNoType IsBankRec { get; set; }
        public DateTime JournalDate { get; set; }
        public string JournalDescription { get; set; } = "";
        public cls_FMS_JournalDetail[] JournalDetail { get; set; } = Array.Empty<cls_FMS_JournalDetail>();
        public string JournalNo { get; set; } = "";
        public string JournalReference { get; set; } = "";
        public long JournalTypeID { get; set; }
        public long LastUpdateByID { get; set; }
        public DateTime LastUpdateDate { get; set; }
        public long PostedByID { get; set; }
        public DateTime PostedDate { get; set; }
        public long ReverseJournalReferenceID { get; set; }
        public long ReviewProcessStatusID { get; set; }
        public YesNoType SalePurchaseFlag { get; set; }
        public double TaxAmount { get; set; }
        public YesNoType TaxOverrideFlag { get; set; }
        public cls_FMS_DistributionDetail[] _DistributionDetail { get; set; } = Array.Empty<cls_FMS_DistributionDetail>();
        public bool _IsEOYJournal { get; set; }

        /// <summary>
        /// MemberwiseClone is shallow, so the JournalDetail and _DistributionDetail arrays are
        /// shared: changing an element through the clone also changes the original, though
        /// assigning a new array to the clone's property does not.
        /// </summary>
        public cls_FMS_JournalHeader Clone()
        {
            return (cls_FMS_JournalHeader)this.MemberwiseClone();
        }
    }
}
