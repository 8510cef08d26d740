/*
 * Describes one kit component row for the ProdKitProd table. It links a product to a component
 * product with a quantity, a sequence string and a group looked up through PARAM under
 * Param.KIT_PRODUCT_GROUP. It also carries three YesNoType flags covering receipts, sales
 * statistics and whether the component is mandatory.
 */
using System;

using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("ProdKitProd", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ProdKitProd : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public Int64 ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 ProductID { get; set; }

        /// <summary>
        /// Points at the same Product lookup as ProductID, so both ends of the kit link are
        /// products.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 KitProductID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double KitQuantity { get; set; }

        /// <summary>
        /// The sequence is a string defaulting to empty, not a number.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public string Sequence { get; set; } = "";

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.KIT_PRODUCT_GROUP")]
        public Int64 KitProductGroupID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType ShowOnReceipt { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType ExcludeFromSalesStats { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType Mandatory { get; set; }

        /// <summary>
        /// Unlike the string fields in the other entities, this one has no initialiser, so it stays
        /// null until something sets it.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string _KitProductGroup { get; set; }
    }
}
