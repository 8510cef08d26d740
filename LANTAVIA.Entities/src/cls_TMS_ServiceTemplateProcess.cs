/*
 * Describes one service template process entry with parent and other-template links, status, sort
 * position, schedule and description.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ServiceTemplateProcess
    {
        public long ID { get; set; }
        public long TemplateID { get; set; }
        public long OtherTemplateID { get; set; }
        public long ParentID { get; set; }
        public long StatusID { get; set; }
        public YesNoType TopLevel { get; set; }
        public long SortingPosition { get; set; }
        public long ServiceTypID { get; set; }
        public long ScheduleID { get; set; }
        public string Description { get; set; } = "";

        /// <summary>
        /// _IsNew and _IsDeleted are bools that start false, while _IsAddedTemplate is a YesNoType
        /// starting at the enum's zero value.
        /// </summary>
        public bool _IsNew { get; set; }
        public YesNoType _IsAddedTemplate { get; set; }
        public bool _IsDeleted { get; set; }
        public long _OtherTemplateNodeID { get; set; }
    }
}
