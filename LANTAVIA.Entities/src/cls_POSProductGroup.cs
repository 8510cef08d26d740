/*
 * Links a POS product to a POS group and maps the link to the POSProductGroup table. Both IDs are
 * synced by GUID lookup on their tables, while the loaded cls_POSProduct object and the name and
 * description are local only.
 */
namespace LANTAVIA.Entities
{
    [cls_Sync.Table("POSProductGroup",IsSync=true,SyncType="LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSProductGroup")]
    public class cls_POSProductGroup : cls_POSAttributeBase
    {
        [cls_Sync.Field(Sync = true,DependantClass= "LANTAVIA.Entities.cls_POSGroup",GUIDLookup = true,GUIDLookupTable = "POSGroup")]
        public long POSGroupID = 0;
        private long _lPOSProductID = 0;
        private cls_POSProduct _POSProduct;
        [cls_Sync.Field(Sync = false)]
        public cls_POSProduct POSProduct { get => _POSProduct; set => _POSProduct = value; }
        [cls_Sync.Field(Sync = true,DependantClass= "LANTAVIA.Entities.cls_POSProduct",GUIDLookup = true,GUIDLookupTable = "POSProduct")]
        public long POSProductID { get => _lPOSProductID; set => _lPOSProductID = value; }

        [cls_Sync.Field(Sync = false)]
        public string Name = "";

        [cls_Sync.Field(Sync = false)]
        public string Description = "";
    }
}
