/*
 * Links a driver to a manifest under its own row ID.
 */
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Entities;

namespace LANTAVIA.Entities
{
    public class cls_TMS_ManifestDriver
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public long DriverID { get; set; }
        /// <summary>
        /// An int, not a bool; defaults to 0.
        /// </summary>
        public int MainDriver { get; set; }
    }
}
