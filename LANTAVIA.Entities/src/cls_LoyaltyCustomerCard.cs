/*
 * Holds a loyalty card barcode and its status as a synced LoyaltyCustomerCard row. The card is
 * tied to its owning customer through a GUID lookup on LoyaltyCustomerID.
 */
namespace LANTAVIA.Entities
{
    [Table("LoyaltyCustomerCard", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_LoyaltyCustomerCard : cls_Sync
    {
        [Field(Sync = false)]
        public Int64 ID { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_LoyaltyCustomer", GUIDLookup = true, GUIDLookupTable = "LoyaltyCustomer")]
        public Int64 LoyaltyCustomerID { get; set; }

        [Field(Sync = true)]
        public string Barcode { get; set; } = "";

        [Field(Sync = true)]
        public Int64 StatusID { get; set; }
    }
}
