/*
 * Charge record for a FromDate to ToDate span with principal, warehouse and service charge IDs and
 * entry and update audit fields. ChargeNo starts as an empty string; every other member takes its
 * type default.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_WMS_ConsolCharge
    {
        public long ID { get; set; }
        public DateTime FromDate { get; set; }
        public DateTime ToDate { get; set; }
        public String ChargeNo { get; set; } = "";
        public long PrincipalID { get; set; }
        public long WarehouseID { get; set; }
        public long ServiceChargeID { get; set; }
        public DateTime DateEntered { get; set; }
        public long EnteredByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public Double ChargeTotal { get; set; }
        public long _DebtorID { get; set; }
    }
}
