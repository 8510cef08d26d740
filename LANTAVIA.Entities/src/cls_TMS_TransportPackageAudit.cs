/*
 * Records one action on a transport package: the action ID, the consignment and item line
 * affected, when, by which user or web user, at which depot, from which source, and a version
 * number string.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for transport package audit.
    /// </summary>
    public class cls_TMS_TransportPackageAudit
    {
        public long ID { get; set; }
        public long TransportPackageID { get; set; }
        public long ActionID { get; set; }
        public long ConsignmentID { get; set; }
        public long CNItemLineID { get; set; }
        public DateTime DateChanged { get; set; }
        public long UserID { get; set; }
        public long DepotID { get; set; }
        public long SourceID { get; set; }
        public long WebUserID { get; set; }
        public string VersionNumber { get; set; } = "";
    }
}
