/*
 * Holds one line of a manifest: the consignment or item line and transport package it carries, its
 * manifest type and position, statuses, depot and fleet links, previous and next planning IDs,
 * arrival and movement times, and scan flags.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_ManifestLine] table.
    /// </summary>
    public class cls_TMS_ManifestLine
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public e_ManifestType ManifestType { get; set; }
        /// <summary>
        /// A plain int; nothing here keeps positions unique or contiguous within a manifest.
        /// </summary>
        public int OrderPosition { get; set; }
        public long ManifestID { get; set; }
        public long LineStatusID { get; set; }
        public long PrevPlanningID { get; set; }
        public long TransportPackageID { get; set; }
        /// <summary>
        /// Holds cls_JobStatusChangeImportExceptions objects and starts empty.
        /// </summary>
        public List<cls_JobStatusChangeImportExceptions> ManifestLineImportExceptions { get; set; } = new List<cls_JobStatusChangeImportExceptions>();
        public long CNItemLineID { get; set; }
        public long ManifestActivityID { get; set; }
        public long LocalManifestCalculationMethodID { get; set; }
        public long GPSStatusID { get; set; }
        public long ManifestFleetID { get; set; }
        public DateTime ActualArrivalTime { get; set; }
        public long NextPlanningID { get; set; }
        public DateTime LastMovementDate { get; set; }
        public YesNoType ScannedOntoManifestFlag { get; set; }
        public YesNoType ScannedIntoDepotFlag { get; set; }
        public long DestinationDepotID { get; set; }
    }
}
