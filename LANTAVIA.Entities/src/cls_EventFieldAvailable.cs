using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A field that can be sent for an event type (EventFieldAvailable table).
    /// </summary>
    public class cls_EventFieldAvailable
    {
        public long ID { get; set; }
        public long EventTypeID { get; set; }
        public string FieldName { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public string TableName { get; set; } = "";
        public bool _Deleted { get; set; }
        public bool _Inserted { get; set; }
    }
}
