/*
 * Describes a POS product entry mapped to the POSProduct table for both sync and POS attributes.
 * It holds a linked cls_Product object and its ID, a name, a description and an SQL filter. The
 * group, screen and reference type values are kept out of sync.
 */
namespace LANTAVIA.Entities
{
    [cls_Sync.Table("POSProduct",IsSync=true,SyncType="LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSProduct")]
    public class cls_POSProduct : cls_POSAttributeBase
    {
        private long _lProductID;

        [cls_Sync.Field(Sync = false)]
        public long _POSGroupID;
        [cls_Sync.Field(Sync = false)]
        public long _POSScreenID;

        /// <summary>
        /// Hides the base ReferenceTypeID only to mark it Sync = false; reads and writes still go
        /// to the base value.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public new long ReferenceTypeID { get => base.ReferenceTypeID; set => base.ReferenceTypeID = value; }
        private cls_Product _typProduct;
        [cls_Sync.Field(Sync = false)]
        public cls_Product Product { get => _typProduct; set => _typProduct = value; }

        /// <summary>
        /// Only this ID is synced, resolved by GUID through the Product table; the Product object
        /// above is not synced, and nothing here keeps it in step with this ID.
        /// </summary>
        [cls_Sync.Field(Sync = true,DependantClass= "LANTAVIA.Entities.cls_Product",GUIDLookup = true,GUIDLookupTable = "Product")]
        public long ProductID { get => _lProductID; set => _lProductID = value; }


        private string _sName = "";
        [cls_Sync.Field(Sync = true)]
        public string Name { get => _sName; set => _sName = value; }
        private string _sDescription = "";
        [cls_Sync.Field(Sync = true)]
        public string Description { get => _sDescription; set => _sDescription = value; }

        private string _sSQLFilter = "";
        [cls_Sync.Field(Sync = true)]
        public string SQLFilter { get => _sSQLFilter; set => _sSQLFilter = value; }
    }
}
