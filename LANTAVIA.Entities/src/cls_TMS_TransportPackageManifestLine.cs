/*
 * Links a transport package to a manifest line, also carrying the consignment, its item line and
 * the manifest, all by ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for transport package manifest line.
    /// </summary>
    public class cls_TMS_TransportPackageManifestLine
    {
        public long ID { get; set; }
        public long TransportPackageID { get; set; }
        public long ManifestLineID { get; set; }
        public long ConsignmentID { get; set; }
        public long CNItemLineID { get; set; }
        public long ManifestID { get; set; }
    }
}
