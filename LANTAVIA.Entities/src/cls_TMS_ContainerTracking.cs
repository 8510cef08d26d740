/*
 * Records one tracking entry for a container: status, depot, manifest, arrival date, and the
 * sender/receiver, consignment and transport package it relates to.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ContainerTracking
    {
        public long ID { get; set; }
        public long ContainerID { get; set; }
        public long StatusID { get; set; }
        public long DepotID { get; set; }
        public long ManifestID { get; set; }
        public DateTime ArrivedDate { get; set; }
        public long SenderReceiverID { get; set; }
        public long ConsignmentID { get; set; }
        public long TransportPackageID { get; set; }
    }
}
