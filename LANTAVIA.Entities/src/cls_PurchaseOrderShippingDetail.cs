/*
 * Holds the shipping record of a purchase order within a shipment: despatch and arrival ports and
 * dates, bill of lading details, document receipt dates, hand-over note, customer delivery date,
 * vessel name and audit fields. The dates are non-nullable DateTime, so an unset date reads as
 * DateTime.MinValue rather than null. Active starts as Yes.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseOrderShippingDetail
    {
        public long ID { get; set; }
        public long ShipmentID { get; set; }
        public long PurchaseOrderID { get; set; }
        public DateTime DespatchDate { get; set; }
        public long DespatchPortID { get; set; }
        public long ArrivalPortID { get; set; }
        public DateTime ETADate { get; set; }
        public DateTime ArrivalDate { get; set; }
        public DateTime BillOfLadingDate { get; set; }
        public String BillOfLadingNumber { get; set; } = "";
        public DateTime CopyDocsReceived { get; set; }
        public DateTime OriginalDocsReceived { get; set; }
        public DateTime PassedOnDate { get; set; }
        public String PassedOnNote { get; set; } = "";
        public DateTime CustomerDeliveryDate { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime EnteredDate { get; set; }
        public long EnteredByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByID { get; set; }
        public String VesselName { get; set; } = "";
    }
}
