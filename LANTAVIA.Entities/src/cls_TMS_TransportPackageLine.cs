/*
 * Holds one consignment item line inside a transport package, with a PrevPlanningID, an IsScanned
 * flag, a _IsDeleted bool and a manifest line ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for transport package line.
    /// </summary>
    public class cls_TMS_TransportPackageLine
    {
        public long ID { get; set; }
        public long CNItemLineID { get; set; }
        public long ConsignmentID { get; set; }
        public long PrevPlanningID { get; set; }
        public YesNoType IsScanned { get; set; }
        public long TransportPackageID { get; set; }
        public bool _IsDeleted { get; set; }
        public long _ManifestLineID { get; set; }
    }
}
