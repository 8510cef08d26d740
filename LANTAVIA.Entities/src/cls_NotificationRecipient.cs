/*
 * One recipient of a notification, linked by NotificationID, with its address fields and its
 * debtor and sender IDs.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for notification recipient.
    /// </summary>
    public class cls_NotificationRecipient
    {
        public long ID { get; set; }
        public string FileLocation { get; set; } = "";
        public string Email { get; set; } = "";
        public string Phone { get; set; } = "";
        public string Url { get; set; } = "";
        public long DebtorID { get; set; }
        public long SenderReceiverID { get; set; }
        /// <summary>
        /// Sent is an int, not a bool, so values other than 0 and 1 fit.
        /// </summary>
        public int Sent { get; set; }
        public long NotificationID { get; set; }
    }
}
