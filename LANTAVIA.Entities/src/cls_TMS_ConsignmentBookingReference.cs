/*
 * Holds one booking reference for a consignment with its last update time and user;
 * BookingReference has no initial value and starts null.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentBookingReference
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public string BookingReference { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }

    }
}
