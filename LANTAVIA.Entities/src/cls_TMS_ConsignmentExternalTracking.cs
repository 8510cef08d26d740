/*
 * Holds one external tracking milestone for a consignment: barcode, status text, milestone date
 * and ETA.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentExternalTracking
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public string Barcode { get; set; }
        public string Status { get; set; }
        public DateTime MilestoneDate { get; set; }
        public DateTime ETA { get; set; }
    }
}
