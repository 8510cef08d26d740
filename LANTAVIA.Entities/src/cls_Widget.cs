/*
 * Header record with code, description and audit IDs and timestamps. Lines starts as an empty list
 * and Active defaults to Yes; each cls_WidgetLine carries a WidgetID.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_Widget
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public long EnteredByID { get; set; }
        public DateTime DateEntered { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }

        public List<cls_WidgetLine> Lines { get; set; } = new List<cls_WidgetLine>();
        public YesNoType Active { get; set; } = YesNoType.Yes;
    }
}
