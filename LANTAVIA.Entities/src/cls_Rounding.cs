/*
 * Maps a Rounding row for cls_Sync: a digit, a direction from the ROUNDING_DIRECTION list and a
 * nearest value.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("Rounding", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_Rounding :cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public int Digit { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.ROUNDING_DIRECTION")]
        public long DirectionID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public long NearestValue { get; set; }

        /// <summary>
        /// A public field that is not synced; nothing here keeps it in step with DirectionID.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public enumRoundingDirection _DirectionEnum;
    }
}
