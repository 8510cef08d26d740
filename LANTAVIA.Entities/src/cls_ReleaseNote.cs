/*
 * Holds one release note: change set ID, developer and client text, date, version, module, screen,
 * user, bug flag, QA notes and reference strings.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [ReleaseNote] table.
    /// </summary>
    public class cls_ReleaseNote
    {
        public long ID { get; set; }
        /// <summary>
        /// Stored as int, unlike the long IDs elsewhere.
        /// </summary>
        public int TFSChangeSetID { get; set; }
        public string DeveloperText { get; set; } = "";
        public string ClientText { get; set; } = "";
        public string ClientPrefs { get; set; } = "";
        public DateTime ChangeDate { get; set; }
        public string VersionNo { get; set; } = "";
        public string ModuleName { get; set; } = "";
        public string UserName { get; set; } = "";
        public string Screen { get; set; } = "";
        /// <summary>
        /// Bug is a plain bool, while most flags in these entities use YesNoType.
        /// </summary>
        public bool Bug { get; set; }
        public string QANotes { get; set; } = "";
        /// <summary>
        /// These two reference strings start empty and are not checked here.
        /// </summary>
        public string LPTaskURL { get; set; } = "";
        public string LANTAVIASupportNo { get; set; } = "";
    }
}
