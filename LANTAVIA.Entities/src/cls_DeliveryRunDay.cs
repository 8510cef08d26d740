/*
 * Gives one day entry of a delivery run as an offset in days and a start time.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_DeliveryRunDay
    {
        public long ID { get; set; }
        public long DeliveryRunID { get; set; }
        public int OffsetDays { get; set; }
        public DateTime StartTime { get; set; }
    }
}
