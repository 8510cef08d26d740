/*
 * Summary line whose ChargeQuantity, ChargeRate and LineTotal are separate stored doubles; nothing
 * here computes LineTotal from the others. It also carries a ConsolChargeID and ChargeDate.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_WMS_ConsolChargeSummary
    {
        public long ID { get; set; }
        public long ChargeTypeID { get; set; }
        public long ProductGroupID { get; set; }
        public Double ChargeQuantity { get; set; }
        public long UOMID { get; set; }
        public long ChargeZoneID { get; set; }
        public Double LineTotal { get; set; }
        public long ConsolChargeID { get; set; }
        public DateTime ChargeDate { get; set; }
        public Double ChargeRate { get; set; }
    }
}
