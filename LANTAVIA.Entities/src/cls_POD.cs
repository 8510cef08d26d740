/*
 * Data record for a proof of delivery on a consignment: delivery date and time, an image and its
 * filename, the POD id, consignment number and current and previous physical status ids.
 */
using LANTAVIA.Enums;
using System;


namespace LANTAVIA.Entities
{
    public class cls_POD
    {
        public Int64 ConsignmentID { get; set; }
        public DateTime ActualDeliveryDate { get; set; }
        /// <summary>
        /// Date and time are held in two separate DateTime properties.
        /// </summary>
        public DateTime ActualDeliveryTime { get; set; }
        public System.Drawing.Image PODImage { get; set; }
        public String PODImageFilename { get; set; } = "";
        public Int64 PODID { get; set; }
        public Int64 PhysicalStatusID { get; set; } //ID of the Current Physical Location
        public Int64 PrevPhysicalStatusID { get; set; } //ID of the Previous Physical Location 
        public string ConsignmentNo { get; set; } = "";
    }
}
