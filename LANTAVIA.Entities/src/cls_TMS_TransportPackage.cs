/*
 * Holds a transport package: its number, from and to depots, pickup and destination addresses and
 * areas, status, container, package type, fleet, debtor, booking reference, notes, flags and audit
 * stamps, with its lines in a list that starts empty.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for transport package.
    /// </summary>
    public class cls_TMS_TransportPackage
    {
        public long ID { get; set; }
        public List<cls_TMS_TransportPackageLine> TransportPackageLines { get; set; } = new List<cls_TMS_TransportPackageLine>();
        public string PackageNumber { get; set; } = "";
        public long FromDepotID { get; set; }
        public long ToDepotID { get; set; }
        public long PickupAddressID { get; set; }
        public long PickupAreaID { get; set; }
        public long DestinationAddressID { get; set; }
        public long DestinationAreaID { get; set; }
        public DateTime WhenCreated { get; set; }
        public long CreatedByID { get; set; }
        public long LastUserID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long StatusID { get; set; }
        public long ContainerID { get; set; }
        public long PackageTypeID { get; set; }
        public string Notes { get; set; } = "";
        public long FleetID { get; set; }
        public long DebtorID { get; set; }
        public YesNoType PrintedFlag { get; set; }
        public YesNoType DeliverAsPackage { get; set; }
        public long ExternalCommodityID { get; set; }
        public string BookingReference { get; set; } = "";
        /// <summary>
        /// The four underscore-prefixed IDs from here on are ordinary properties like the rest,
        /// each 0 until set; nothing here fills them from the lines or from the depot IDs above.
        /// </summary>
        public long _WebUserID { get; set; }
        public long _CurrentDepotID { get; set; }
        public long _ActiveManifestID { get; set; }
        public long _ManifestToDepotID { get; set; }
    }
}
