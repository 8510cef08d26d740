/*
 * Maps a row of the UnmatchedBarcodes table through cls_Sync attributes: the table is marked
 * IsSync false and each field Sync false.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// SyncType gives cls_Sync by full type name as a string, so the compiler does not check it.
    /// </summary>
    [cls_Sync.Table("UnmatchedBarcodes", IsSync = false, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_UnmatchedBarcodes : cls_Sync
    {
        #region Variables Region
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public string Barcode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public long BarcodeScanLogID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public DateTime ScanWhen { get; set; }
        #endregion
    }
}
