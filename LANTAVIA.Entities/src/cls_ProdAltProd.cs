/*
 * Describes one alternative-product row for the ProdAltProd table. The row holds two Product
 * references, a rank and an auto-substitute flag, all marked Sync = true. The row ID and two code
 * strings are marked Sync = false.
 */
using System;

using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("ProdAltProd", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ProdAltProd : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public Int64 ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 ProductID { get; set; }

        /// <summary>
        /// Both IDs use the same Product lookup settings, so the only thing that tells them apart
        /// is which property holds which product.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 AltProdID { get; set; }

        /// <summary>
        /// Rank is a string rather than a number and defaults to empty.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public string Rank { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public YesNoType IsAutoSubstitute { get; set; }

        [cls_Sync.Field(Sync = false)]
        public string _AltProdCode { get; set; } = "";
        [cls_Sync.Field(Sync = false)]
        public string _ProductCode { get; set; } = "";
    }
}
