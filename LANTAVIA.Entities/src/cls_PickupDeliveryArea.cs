/*
 * One pickup or delivery area with its zone, depot, onforwarder, subcontractor and delivery run
 * IDs, underscore fields holding the zone and depot code and name, four user-defined text fields
 * and an active flag.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [PickupDeliveryArea] table.
    /// </summary>
    public class cls_PickupDeliveryArea
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public string Name { get; set; } = "";
        /// <summary>
        /// OnforwardFlag, DepotFlag and Active start at YesNoType's zero member, while
        /// MetroLocationFlag is a plain bool.
        /// </summary>
        public YesNoType OnforwardFlag { get; set; }
        public long OnforwarderID { get; set; }
        public YesNoType DepotFlag { get; set; }
        public long DeliveryZoneID { get; set; }
        /// <summary>
        /// These texts start as "" and this class does not fill them from DeliveryZoneID or
        /// DepotID.
        /// </summary>
        public string _DeliveryZoneCode { get; set; } = "";
        public string _DeliveryZoneDesc { get; set; } = "";
        public long DepotID { get; set; }
        public string _DepotCode { get; set; } = "";
        public string _DepotName { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public string Notes { get; set; } = "";
        public YesNoType Active { get; set; }
        public string UserDef1 { get; set; } = "";
        public string UserDef2 { get; set; } = "";
        public string UserDef3 { get; set; } = "";
        public string UserDef4 { get; set; } = "";
        public long SubcontractorID { get; set; }
        public long DeliveryRunID { get; set; }
        public bool MetroLocationFlag { get; set; }
    }
}
