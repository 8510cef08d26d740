/*
 * Top of the production calendar tree: a year holds its periods in _Calendar, and each period
 * holds its days. ParentYearID and RevisionNumber sit beside them to relate revisions of a year.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Production year of a production line (MFG_ProductionLineYear table) with its calendar periods.
    /// </summary>
    public class cls_MFG_ProductionLineYear
    {
        public long ID { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime EndDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public string Name { get; set; } = "";
        /// <summary>
        /// NoOfPeriods is stored apart from _Calendar; nothing here makes it equal
        /// _Calendar.Length.
        /// </summary>
        public long NoOfPeriods { get; set; }
        public long ParentYearID { get; set; }
        public long ProductionLineID { get; set; }
        public int RevisionNumber { get; set; }
        public DateTime StartDate { get; set; }
        public long StatusID { get; set; }
        public cls_MFG_ProductionLineCalendar[] _Calendar { get; set; } = Array.Empty<cls_MFG_ProductionLineCalendar>();
        /// <summary>
        /// Holds a second end date beside EndDate, and this class does not keep the two in step.
        /// </summary>
        public DateTime _EndDate_PreviousValue { get; set; }
        public bool _IsNewRevision { get; set; }
    }
}
