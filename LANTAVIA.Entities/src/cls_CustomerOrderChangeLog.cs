/*
 * Plain data holder for one logged change. ValueBefore and ValueAfter are strings, so a field of
 * any type is kept as text, and both start empty rather than null.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A field change on a customer order (CustomerOrderChangeLog table).
    /// </summary>
    public class cls_CustomerOrderChangeLog
    {
        public long ID { get; set; }
        public long ChangedFieldID { get; set; }
        public long CustomerOrderID { get; set; }
        public DateTime DateSent { get; set; }
        public DateTime DateUpdated { get; set; }
        public long ReasonID { get; set; }
        public long UserID { get; set; }
        public string ValueAfter { get; set; } = "";
        public string ValueBefore { get; set; } = "";
        /// <summary>
        /// The underscore members carry names and codes beside the IDs, and this class does not
        /// look them up from ChangedFieldID or ReasonID.
        /// </summary>
        public string _ChangedFieldName { get; set; } = "";
        public string _EventCode { get; set; } = "";
        public long _PrincipalID { get; set; }
        public string _ReasonCode { get; set; } = "";
    }
}
