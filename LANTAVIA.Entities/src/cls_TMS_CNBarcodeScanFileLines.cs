/*
 * Data row for one barcode in a scan file, linked by CNBarcodeScanFileID, with tracking and
 * item-detail ids and a YesNoType scanned flag.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CNBarcodeScanFileLines
    {
        public Int64 ID { get; set; }
        public Int64 CNBarcodeScanFileID { get; set; }
        public Int64 TrackingID { get; set; }
        public string Barcode { get; set; } = "";
        public Int64 CNItemDetailID { get; set; }
        public YesNoType Scanned { get; set; }
    }
}
