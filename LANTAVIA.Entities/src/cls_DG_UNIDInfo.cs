/*
 * Describes one UNID entry: its text, DG class ID and class text, proper shipping description, an
 * active flag defaulting to Yes, a Threshold, an EPG document ID and the last update; ID is an int
 * here, not a long.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_DG_UNIDInfo
    {
        public int ID { get; set; }
        public string UNIDText { get; set; } = "";
        public int DGClassID { get; set; }
        public string DGClassText { get; set; } = "";
        public string DGProperShippingDescription { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public long EPGDocumentID { get; set; }
        public decimal Threshold { get; set; }
    }
}
