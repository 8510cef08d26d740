/*
 * Describes a freight type profile with debtor, commodity and freight type IDs, DG fields, weight,
 * dimensions and audit fields.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace LANTAVIA.Entities
{
    public class cls_TMS_FreightTypeProfile
    {
        public long ID { get; set; }
        /// <summary>
        /// Required rejects empty strings by default, so a new profile whose Name is still "" fails
        /// DataAnnotations validation until a name is set.
        /// </summary>
        [Required]
        public string Name { get; set; } = "";
        public string Description { get; set; } = "";
        public long DebtorID { get; set; }
        public long CommodityID { get; set; }
        public long FreightTypeID { get; set; }
        public string DGUNIDNumber { get; set; } = "";
        public long DGClassID { get; set; }
        public long DGPackGroupID { get; set; }
        public string DGShippingDesc { get; set; } = "";
        public decimal Weight { get; set; }
        public decimal Length { get; set; }
        public decimal Width { get; set; }
        public decimal Height { get; set; }
        /// <summary>
        /// An int that starts at 1, not an enum like the Active flags on other types.
        /// </summary>
        public int Active { get; set; } = 1;
        public DateTime CreatedDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedBy { get; set; }


    }
}
