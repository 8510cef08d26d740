/*
 * Links a product to a reporting group for the ProdReportGroup table. The product reference
 * resolves through the Product table, and the group resolves through PARAM under
 * Param.PRODUCT_REPORTING_GROUP.
 */
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("ProdReportGroup", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_ProdReportGroup : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public Int64 ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public Int64 ProductID { get; set; }

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_REPORTING_GROUP")]
        public Int64 GroupID { get; set; }
    }
}
