/*
 * Holds one saved selection criterion for a field: its field name and description, a selection
 * type, up to six text values each with a matching numeric ID, the user, the last update time and
 * an Active flag.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SelectionDetail] table.
    /// </summary>
    public class cls_SelectionDetail
    {
        public long ID { get; set; }
        public long SelectionHeaderID { get; set; }
        public string ProgramsFieldName { get; set; } = "";
        public string FieldDescription { get; set; } = "";
        /// <summary>
        /// Value1 to Value6 pair by number with Value1ID to Value6ID; text slots never assigned
        /// stay empty strings and their IDs stay 0.
        /// </summary>
        public string Value1 { get; set; } = "";
        public string Value2 { get; set; } = "";
        public string Value3 { get; set; } = "";
        public string Value4 { get; set; } = "";
        public string Value5 { get; set; } = "";
        public string Value6 { get; set; } = "";
        public string SelectionType { get; set; } = "";
        public long Value1ID { get; set; }
        public long Value2ID { get; set; }
        public long Value3ID { get; set; }
        public long Value4ID { get; set; }
        public long Value5ID { get; set; }
        public long Value6ID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long UserID { get; set; }
        public YesNoType Active { get; set; }
    }
}
