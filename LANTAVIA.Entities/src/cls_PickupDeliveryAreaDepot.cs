using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for pickup delivery area depot.
    /// </summary>
    public class cls_PickupDeliveryAreaDepot
    {
        public long ID { get; set; }
        public long DepotID { get; set; }
        public string _DepotCode { get; set; } = "";
        public string _DepotName { get; set; } = "";
    }
}
