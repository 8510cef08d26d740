/*
 * Carries one consignment's identifiers together with the manifest, fleet, planning IDs,
 * destination depot and container it is linked to, as a settable property bag with no behaviour.
 */
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_ConsignmentDetails
    {
        public string ConsignmentNo { get; set; } = "";
        public string ReferenceNo { get; set; } = "";
        public long ConsignmentID { get; set; } = 0;
        public long TransportPackageID { get; set; } = 0;
        public e_ManifestType ManifestLineType { get; set; }
        public long ManifestID { get; set; } = 0;
        public long ManifestFleetID { get; set; } = 0;
        public long ManifestStatusID { get; set; } = 0;
        public List<long> PlanningIDs { get; set; } = new List<long>();
        public long DestinationDepotID { get; set; } = 0;
        /// <summary>
        /// Position and ContainerID start at -1 rather than 0, unlike the other numeric IDs here.
        /// </summary>
        public int Position { get; set; } = -1;
        public long ContainerID { get; set; } = -1;
    }
}
