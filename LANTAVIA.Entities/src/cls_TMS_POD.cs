/*
 * Records a POD for a consignment on a manifest: driver, who received it and when it was signed,
 * arrival time, condition and reason, latitude and longitude, PDAUID and a signature image.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for pod.
    /// </summary>
    public class cls_TMS_POD
    {
        public long ID { get; set; }
        public long DriverID { get; set; }
        public DateTime DateSigned { get; set; }
        public string ReceivedBy { get; set; } = "";
        public long ConditionID { get; set; }
        public string ConditionNote { get; set; } = "";
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public long ConsignmentID { get; set; }
        public long ManifestID { get; set; }
        public DateTime DateArrived { get; set; }
        public string PDAUID { get; set; } = "";
        public long PODReasonID { get; set; }
        /// <summary>
        /// Has no initializer and stays null until assigned, while the string members start empty.
        /// </summary>
        public System.Drawing.Image SignatureImage { get; set; }
    }
}
