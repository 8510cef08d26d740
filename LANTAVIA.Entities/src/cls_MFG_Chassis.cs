/*
 * Represents a chassis record that derives from cls_Sync. Attributes nested in cls_Sync tag the
 * class with the MFG_Chassis table name and its sync settings. Each property carries a Field
 * attribute that says whether it takes part in syncing.
 */
using System;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    #region Chassis
    [cls_Sync.Table("MFG_Chassis", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_MFG_Chassis : cls_Sync
    {
        /// <summary>
        /// ID is the only property marked Sync = false; every other property here is marked Sync =
        /// true.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long ProductID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long StatusID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long JobID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string Code { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Notes { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public long SalesOrderLineID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long PlyColourID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long CushionColourID { get; set; }

        /// <summary>
        /// Awning and Active are int rather than bool. Awning's explicit 0 is the same default an
        /// int already has.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public int Awning { get; set; } = 0;

        [cls_Sync.Field(Sync = true)]
        public long ChassisTypeID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public int Active { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long CreatedBy { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime CreatedDate { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long LastUpdatedBy { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdatedDate { get; set; }
    }
    #endregion
}
