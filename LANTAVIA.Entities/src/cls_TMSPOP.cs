/*
 * Records a POP event for a consignment on a manifest: driver, reason and note, latitude and
 * longitude, a signature image, several timestamps, a transport package, and item lines in a list
 * that starts empty.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_POP] table.
    /// </summary>
    public class cls_TMSPOP
    {
        public long ID { get; set; }
        public long DriverID { get; set; }
        public long ReasonID { get; set; }
        public string ReasonNote { get; set; } = "";
        public double Lat { get; set; }
        public double Long { get; set; }
        /// <summary>
        /// Has no initializer, so it stays null until set.
        /// </summary>
        public System.Drawing.Image Signature { get; set; }
        public long ConsignmentID { get; set; }
        public long ManifestID { get; set; }
        public DateTime DateTime { get; set; }
        public DateTime DateArrived { get; set; }
        public DateTime ProcessedDatetime { get; set; }
        public long TransportPackageID { get; set; }
        public List<cls_TMS_POP_CNItemLine> POPCNItemLines { get; set; } = new List<cls_TMS_POP_CNItemLine>();
    }
}
