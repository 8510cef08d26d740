/*
 * Holds one documentation entry: its number, type, module, a version range, an internal-use flag,
 * the text itself, and who entered and last changed it. It is a data holder with no behaviour.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_Documentation
    {
        public Int64 ID { get; set; } = 0;
        public String DocumentationNo { get; set; } = "";
        public int DocumentationType { get; set; } = 0;
        public long ModuleID { get; set; } = 0;
        /// <summary>
        /// VersionStart and VersionEnd are doubles that bound a version range as a pair, and both
        /// start at 0.
        /// </summary>
        public double VersionStart { get; set; } = 0;
        public double VersionEnd { get; set; } = 0;
        public YesNoType InternalUse { get; set; } = YesNoType.Yes;
        public String Name { get; set; } = "";
        public String Notes { get; set; } = "";
        public string Documentation { get; set; } = "";
        public Int32 Status { get; set; } = 0;
        public Int64 EnteredByID { get; set; } = 0;
        public DateTime EnteredDate { get; set; }
        public Int64 LastUpdatedID { get; set; } = 0;
        public DateTime LastUpdatedDate { get; set; }
    }
}
