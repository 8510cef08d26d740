/*
 * Links a container to a manifest by ID and carries its container number, seal number and de-hire
 * text, all defaulting to empty strings.
 */
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestContainer
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public long ContainerID { get; set; }
        public string ContainerNo { get; set; } = "";
        public string SealNo { get; set; } = "";
        public string DeHire { get; set; } = "";
    }
}
