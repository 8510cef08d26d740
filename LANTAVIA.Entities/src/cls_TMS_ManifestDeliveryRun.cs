/*
 * Links one delivery run ID to one manifest ID under its own row ID.
 */
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestDeliveryRun
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public long DeliveryRunID { get; set; }     
    }
}
