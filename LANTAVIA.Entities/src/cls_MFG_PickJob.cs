/*
 * Carries a pick job record together with working values kept beside it: a refresh marker, a
 * DataView, a job number string and the list of its pick lines.
 */
using System;
using System.Collections.Generic;
using System.Data;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_PickJob
    {
        // --- Fields from MFG_PickJob table ---
        public Int64 ID { get; set; }
        public Int64 JobID { get; set; }
        public DateTime PickDate { get; set; }
        public Int64 EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public Int64 LastUserID { get; set; }
        public Int64 WarehouseID { get; set; }
        public Int64 StatusID { get; set; }
        public double PickQty { get; set; }
        public string PickNumber { get; set; } = "";
        public string Notes { get; set; } = "";
        /// <summary>
        /// Defaults to YesNoType.Yes, so a new instance counts as outstanding until it is set
        /// otherwise.
        /// </summary>
        public YesNoType OutstandingFlag { get; set; } = YesNoType.Yes;

        // --- Helper/Custom Fields ---
        public bool _HasRefreshed { get; set; }
        /// <summary>
        /// Has no initializer, so it is null until assigned.
        /// </summary>
        public DataView _dtvOutstanding { get; set; }
        public string _JobNumber { get; set; } = "";
        /// <summary>
        /// Starts as an empty list, so lines can be added to it without a null check.
        /// </summary>
        public List<cls_MFG_PickJobLine> PickJobLines { get; set; } = new List<cls_MFG_PickJobLine>();
    }
}
