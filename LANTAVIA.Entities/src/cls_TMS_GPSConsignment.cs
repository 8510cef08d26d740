/*
 * Pairs one GPS job's data (consignment and unit IDs, status, text, vehicle, driver and times)
 * with LANTAVIA-side tracking, consignment, manifest and fleet IDs, plus an ICSGPS request string,
 * its date and system ID, and POD request details. String members start empty and DateTime members
 * start as DateTime.MinValue.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GPS-prefixed and LANTAVIA-prefixed members come in pairs, for example GPSFleetID and
    /// LANTAVIAFleetID, and GPSOrderPosition and LANTAVIAOrderPosition.
    /// </summary>
    public class cls_TMS_GPSConsignment
    {
        public long ID { get; set; }
        public string GPSConsignmentID { get; set; } = "";
        public string GPSUnitID { get; set; } = "";
        public string GPSStatus { get; set; } = "";
        public string GPSText { get; set; } = "";
        /// <summary>
        /// GPSJobFound, LANTAVIAJobFound, Active, Processed and PODObtained are ints, not bools or
        /// YesNoType.
        /// </summary>
        public int GPSJobFound { get; set; }
        public DateTime GPSDateTime { get; set; }
        public int LANTAVIAJobFound { get; set; }
        public long LANTAVIATrackingID { get; set; }
        public long LANTAVIAConsignmentID { get; set; }
        public long LANTAVIAManifestID { get; set; }
        public DateTime LANTAVIAChangedDate { get; set; }
        public string ICSGPSRequest { get; set; } = "";
        public DateTime ICSGPSRequestDate { get; set; }
        public int Active { get; set; }
        public long GPSFleetID { get; set; }
        public long LANTAVIAFleetID { get; set; }
        public string LANTAVIAUnitID { get; set; } = "";
        public string GPSVehicle { get; set; } = "";
        public string GPSDriver { get; set; } = "";
        /// <summary>
        /// The two order positions are separate ints, so the GPS and LANTAVIA sequences can differ.
        /// </summary>
        public int LANTAVIAOrderPosition { get; set; }
        public int GPSOrderPosition { get; set; }
        public int Processed { get; set; }
        public long ICSGPSSystemID { get; set; }
        public DateTime GPSStartTime { get; set; }
        public DateTime GPSPickupTime { get; set; }
        public DateTime GPSCompleteTime { get; set; }
        /// <summary>
        /// PODRequested is a DateTime while PODObtained is an int.
        /// </summary>
        public DateTime PODRequested { get; set; }
        public int PODObtained { get; set; }
    }

}
