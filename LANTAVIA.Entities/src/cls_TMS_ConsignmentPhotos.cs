/*
 * Holds one photo record for a consignment: the PDAUID, event type, file name, latitude and
 * longitude, and the last update time and user.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ConsignmentPhotos : ICloneable
    {
        public long ID { get; set; }
        public string PDAUID { get; set; }
        public long ConsignmentID { get; set; }
        public int EventTypeID { get; set; }
        public string FileName { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }

        /// <summary>
        /// A memberwise copy is enough, since the only reference members are immutable strings, so
        /// copy and original share nothing that can change.
        /// </summary>
        public object Clone()
        {
            return (cls_TMS_ConsignmentPhotos)this.MemberwiseClone();
        }

    }
}
