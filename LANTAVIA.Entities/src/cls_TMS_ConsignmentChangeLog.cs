/*
 * Data record logging a change to a consignment: when, by whom, status and reason ids, manifest
 * and consignment status ids, send time and a NotSent value, plus underscore fields for the
 * changed field, reason and event codes and debtor.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentChangeLog
    {
        public Int64 ID { get; set; }

        public Int64 ConsignmentID { get; set; }

        public DateTime DateUpdated { get; set; }
        public Int64 StatusID { get; set; }
        public Int64 UserID { get; set; }
        public Int64 ReasonID { get; set; }

        public DateTime DateSent { get; set; }
        public Int64 NotSent { get; set; }
        public String _ReasonCode { get; set; } = "";

        /// <summary>
        /// Unlike _ReasonCode, these strings have no initializer and start null.
        /// </summary>
        public string _ChangedFieldName { get; set; }
        public Int64 _ChangedFieldID { get; set; }
        public string _ChangedFieldValue { get; set; }
        public Int64 ManifestID { get; set; }
        public Int64 ConsignmentStatusID { get; set; }
        public string _PDAReasonCode { get; set; }
        public long _DebtorID { get; set; }
        public string _EventCode { get; set; }
    }
}
