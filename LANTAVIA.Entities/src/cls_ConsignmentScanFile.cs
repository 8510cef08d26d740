/*
 * Data record tying a scan filename to a manifest, with a last-updated time.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_ConsignmentScanFile
    {
        public Int64 ID { get; set; }
        public String Filename { get; set; } = "";
        public Int64 ManifestID { get; set; }
        public DateTime LastUpdated { get; set; }
    }
}
