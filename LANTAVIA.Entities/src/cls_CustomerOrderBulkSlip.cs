/*
 * Plain data holder for one bulk pick slip, with no logic. Flags are YesNoType, counts and IDs
 * start at zero, DateTime members start at DateTime.MinValue and SlipNumber starts empty.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Bulk pick slip grouping customer orders (CustomerOrderBulkSlip table).
    /// </summary>
    public class cls_CustomerOrderBulkSlip
    {
        public long ID { get; set; }
        public long AssignedToID { get; set; }
        public DateTime DateCreated { get; set; }
        public DateTime DateRequired { get; set; }
        public YesNoType LabelsVerifiedFlag { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        /// <summary>
        /// ManifestCounter is an int kept apart from ManifestID; this class neither increments it
        /// nor links it to the ID.
        /// </summary>
        public int ManifestCounter { get; set; }
        public long ManifestID { get; set; }
        public YesNoType ManualLabelVerifyFlag { get; set; }
        public DateTime OrderDate { get; set; }
        public long PrincipalID { get; set; }
        public YesNoType PrintAscendingFlag { get; set; }
        public YesNoType PrintNeededFlag { get; set; }
        public long ReceiverID { get; set; }
        public YesNoType ShortLabelVerifyFlag { get; set; }
        public YesNoType ShortPickFlag { get; set; }
        public string SlipNumber { get; set; } = "";
        public long StatusID { get; set; }
        public long WarehouseID { get; set; }
    }
}
