/*
 * Holds one loyalty customer as a row of the LoyaltyCustomer table, marked as a sync table.
 * Properties flagged Sync = true are the columns exchanged by sync. The three foreign keys flagged
 * GUIDLookup name the Debtor, Address and User tables that their IDs resolve against. ID and the
 * attached address, card, telephone and email objects are flagged Sync = false, so they stay local
 * and are filled separately.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("LoyaltyCustomer", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_LoyaltyCustomer : cls_Sync
    {
        /// <summary>
        /// Local key, kept out of sync.
        /// </summary>
        [Field(Sync = false)]
        public Int64 ID { get; set; }

        /// <summary>
        /// Refers to a Debtor row; it is resolved by GUID through the Debtor table rather than
        /// taken as a raw local ID.
        /// </summary>
        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]
        public Int64 DebtorID { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Address", GUIDLookup = true, GUIDLookupTable = "Address")]
        public Int64 AddressID { get; set; }

        [Field(Sync = true)]
        public string Code { get; set; } = "";

        [Field(Sync = true)]
        public string FirstName { get; set; } = "";

        [Field(Sync = true)]
        public string Surname { get; set; } = "";

        [Field(Sync = true)]
        public Int64 Points { get; set; }

        [Field(Sync = true)]
        public string Notes { get; set; } = "";

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public Int64 PreferredStaffID { get; set; }

        [Field(Sync = true)]
        public YesNoType Active { get; set; }

        [Field(Sync = true)]
        public YesNoType TaxExempt { get; set; }

        [Field(Sync = true)]
        public YesNoType Business { get; set; }

        [Field(Sync = true)]
        public DateTime DateCreated { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public Int64 CreatedByID { get; set; }

        [Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public Int64 UpdatedByID { get; set; }

        /// <summary>
        /// A public field rather than a property, unlike the other attached objects, and created
        /// empty so it is never null on a new instance.
        /// </summary>
        [Field(Sync = false)]
        public cls_Address Address = new cls_Address();

        [Field(Sync = false)]
        public cls_LoyaltyCustomerCard LoyaltyCustomerCard { get; set; } = new cls_LoyaltyCustomerCard();

        /// <summary>
        /// Starts as an empty array rather than null, so callers can loop over it without a null
        /// check.
        /// </summary>
        [Field(Sync = false)]
        public cls_Telephone[] Telephone { get; set; } = new cls_Telephone[0];

        [Field(Sync = false)]
        public cls_Email[] EMail { get; set; } = new cls_Email[0];
    }
}
