/*
 * Holds a synced row granting a POS employee group one function, given as a reference type and a
 * reference.
 */
namespace LANTAVIA.Entities
{
    [Table("POSEmployeeGroupFunction", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSEmployeeGroupFunction : cls_Sync
    {

        [Field(Sync = false)]
        public Int64 ID { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSEmployeeGroup", GUIDLookup = true, GUIDLookupTable = "POSEmployeeGroup")]
        public Int64 POSEmployeeGroupID { get; set; }

        /// <summary>
        /// Resolved through the PARAM table, matching ID in the named reference lookup against its
        /// NumField2 column.
        /// </summary>
        [Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.POS_ATTRIBUTE_REFERENCE", LookupTableName = "Param.POS_ATTRIBUTE_REFERENCE", LookupTableFieldName = "ID", LookupReferenceTableFieldName = "NumField2")]
        public Int64 ReferenceTypeID { get; set; }


        /// <summary>
        /// Names ReferenceTypeID as its lookup field, so how this ID is resolved depends on that
        /// field's value.
        /// </summary>
        [Field(Sync = true, LookUpFieldName = "ReferenceTypeID")]
        public Int64 ReferenceID { get; set; }
    }
}
