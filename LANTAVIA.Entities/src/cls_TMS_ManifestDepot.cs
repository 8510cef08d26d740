/*
 * Links one depot ID to one manifest ID under its own row ID.
 */
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestDepot
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public long DepotID { get; set; }
    }
}
