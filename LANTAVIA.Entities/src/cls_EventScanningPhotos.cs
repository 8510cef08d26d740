/*
 * Data record for a photo taken during a scan event, linking the file to a consignment, manifest,
 * item line and scan action, with device id, barcode, coordinates and last-update audit.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_EventScanningPhotos : ICloneable
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public Int64 ManifestID { get; set; }
        public Int64 CNItemLineID { get; set; }
        public Int32 ScanActionID { get; set; }
        public String PDAUID { get; set; } = "";
        public String Barcode { get; set; } = "";
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public DateTime LastUpdated { get; set; }
        public Int64 LastUserID { get; set; }
        public String FileName { get; set; } = "";
        /// <summary>
        /// Every member is a value type or a string, so this shallow copy is fully independent of
        /// the original.
        /// </summary>
        public object Clone() => (
            cls_EventScanningPhotos ) this.MemberwiseClone();
    }
}
