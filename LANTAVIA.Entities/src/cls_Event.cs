/*
 * Records one event by type and date, with the IDs of the consignment, line, customer order,
 * manifest, stock order, user and generic references it concerns, and int flags for processing and
 * notification.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// An event raised for notifications (Event table).
    /// </summary>
    public class cls_Event
    {
        public long ID { get; set; }
        public long CNItemLineID { get; set; }
        public long ConsignmentID { get; set; }
        public long CustomerOrderID { get; set; }
        public DateTime EventDate { get; set; }
        /// <summary>
        /// Defaults to Guid.Empty when not assigned, so all events left unset share that one group
        /// value.
        /// </summary>
        public Guid EventGroupGuid { get; set; }
        public int EventProcessed { get; set; }
        public long EventTypeID { get; set; }
        public long ManifestID { get; set; }
        public int NotificationEnabled { get; set; }
        public long ReferenceID { get; set; }
        public long ReferenceID2 { get; set; }
        public long ReferenceTypeID { get; set; }
        public long ReportingDelaySeconds { get; set; }
        public long StockOrderID { get; set; }
        public long UserID { get; set; }
    }
}
