/*
 * Data record for a schedule attached to a job: code, name, start and end times, a frequency type
 * id with a frequency count, an active flag starting at Yes and audit fields.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SYN_Schedule
    {
        public Int64 ID { get; set; }
        public String Code { get; set; } = "";
        public string Name { get; set; } = "";
        public Int64 JobID { get; set; }
        public DateTime StartDateTime { get; set; }
        public DateTime EndDateTime { get; set; }
        public Int64 FrequencyTypeID { get; set; }
        public Int32 Frequency { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public Int64 UserID { get; set; }
    }
}
