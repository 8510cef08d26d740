/*
 * One queued notification for an event, with its attempt count, processed flag and date, suspended
 * flag, and data and delivery types.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for notification.
    /// </summary>
    public class cls_Notification
    {
        public long ID { get; set; }
        public long EventID { get; set; }
        public int NumberAttempts { get; set; }
        public bool NotificationProcessed { get; set; }
        public DateTime NotificationProcessedDate { get; set; }
        public YesNoType SuspendedFlag { get; set; }
        public long NotificationDataTypeID { get; set; }
        public long NotificationDeliveryTypeID { get; set; }
        /// <summary>
        /// EventTypeID is int while the other IDs are long.
        /// </summary>
        public int EventTypeID { get; set; }
        public DateTime NotificationDate { get; set; }
        /// <summary>
        /// EventGroupGuid stays Guid.Empty until it is set.
        /// </summary>
        public Guid EventGroupGuid { get; set; }
    }
}
