/*
 * Carries incident detail for one support note: what the issue relates to, a product with its
 * batch or serial and its use-by and manufacture dates, the supplier, the issue type, the
 * progression status and notes.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupportIncidentDetail
    {
        public long ID { get; set; }
        public long SupportNotesID { get; set; }
        public EnumIncidentIssueRelatedTo IssueRelatedToEnum { get; set; }
        public string ProductCode { get; set; } = "";
        public string ProductDesc { get; set; } = "";
        public long ProductID { get; set; }
        public string BatchSerial { get; set; } = "";
        public long BatchSerialID { get; set; }
        /// <summary>
        /// The DateTime fields have no initializer, so an unset date reads as DateTime.MinValue,
        /// not null.
        /// </summary>
        public DateTime UseByDate { get; set; }
        public DateTime MFGDate { get; set; }
        public DateTime TimeReceived { get; set; }
        public string Notes { get; set; }  = "";
        public string IncidentNumber {  get; set; } = "";
        public long ProgressionStatusID { get; set; }
        public string DetailHistory { get; set; } = "";
        public long SupplierID { get; set; }
        public long IssueTypeID { get; set; }
        /// <summary>
        /// The Comp_ group mirrors ProductCode through MFGDate field for field, giving a second,
        /// separate set of the same values.
        /// </summary>
        public string Comp_ProductCode { get; set; } = "";
        public string Comp_ProductDesc { get; set; } = "";
        public long Comp_ProductID { get; set; }
        public string Comp_BatchSerial { get; set; } = "";
        public long Comp_BatchSerialID { get; set; }
        public DateTime Comp_UseByDate { get; set; }
        public DateTime Comp_MFGDate { get; set; }
    }
}
