using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for manifest fleet.
    /// </summary>
    public class cls_TMS_ManifestFleet
    {
        public long FleetID { get; set; }
    }
}
