/*
 * Links a POD to one consignment item line and a manifest line, all by ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for pod cnitem line.
    /// </summary>
    public class cls_TMS_POD_CNItemLine
    {
        public long ID { get; set; }
        public long PODID { get; set; }
        public long ConsignmentID { get; set; }
        public long CNItemLineID { get; set; }
        public long ManifestLineID { get; set; }
    }
}
