/*
 * Entity for an address row that takes part in sync. The Table attribute names the Address table,
 * and each property's Field attribute says whether it syncs and whether it is resolved by GUID
 * lookup. Text fields default to empty strings. The underscore-prefixed properties hold state and
 * country codes and descriptions and are kept out of sync.
 */
using System;
using System.Dynamic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Address business entity class that maps the [Address] table
    /// </summary>
	[Serializable]
    [cls_Sync.Table("Address", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_Address : cls_Sync
    {

        #region ----- Attribute -----
        /// <summary>
        /// Excluded from sync. The GUID inherited from cls_Sync is the field marked as the sync
        /// key.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string Address { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Postcode { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string Suburb { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string State { get; set; } = "";

        /// <summary>
        /// Marked for GUID lookup in the PARAM table under the State parameter class, separately
        /// from the free-text State above.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.State")]
        public long StateID { get; set; }

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.Country")]
        public long CountryID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public decimal Latitude { get; set; }

        [cls_Sync.Field(Sync = true)]
        public decimal Longitude { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string AddressHash { get; set; } = "";

        // Extra Attributes (potential database fields)

        [cls_Sync.Field(Sync = false)]
        public string _StateCode { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _StateDescription { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _CountryCode { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _CountryDescription { get; set; } = "";

        #endregion
        
        #region ----- Constructors -----
        public cls_Address()
        {

        }
        #endregion

        #region ----- Business Logic -----


        /// <summary>
        /// MemberwiseClone makes a shallow copy. Every member is a value type, a string or the
        /// immutable event delegate, so edits to the copy leave the original as it was. The copy
        /// also takes over GUID, VersionNo and the existing PropertyChanged subscribers.
        /// </summary>
        public cls_Address Clone()
        {
            // Returns a clone of the object
            return (cls_Address)this.MemberwiseClone();
        }
        #endregion


    }
}
