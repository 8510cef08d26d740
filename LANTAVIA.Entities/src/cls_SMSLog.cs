/*
 * Carries one SMS log record: the message text, the document it refers to by type, ID and number,
 * its status, audit stamps and an error text, plus the lines for each recipient.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SMSLog] table.
    /// </summary>
    public class cls_SMSLog
    {
        public long ID { get; set; }
        /// <summary>
        /// Starts as an empty list rather than null, so lines can be added at once.
        /// </summary>
        public List<cls_SMSLogLine> SMSLogLines { get; set; } = new List<cls_SMSLogLine>();
        public string Message { get; set; } = "";
        public long _SMSSetupID { get; set; }
        public long DocumentTypeID { get; set; }
        public long DocumentID { get; set; }
        public string DocumentNo { get; set; } = "";
        public long StatusID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public long CreateByID { get; set; }
        public DateTime CreateDate { get; set; }
        public string ErrorMessage { get; set; } = "";
        public long DocumentID_2 { get; set; }
    }
}
