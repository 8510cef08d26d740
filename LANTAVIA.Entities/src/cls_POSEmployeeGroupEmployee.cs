/*
 * Holds a synced link row joining one POS employee group to one employee. Both keys are resolved
 * by GUID lookup against their own tables.
 */
namespace LANTAVIA.Entities
{
    [Table("POSEmployeeGroupEmployee", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSEmployeeGroupEmployee : cls_Sync
    {

        [Field(Sync = false)]
        public Int64 ID { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSEmployeeGroup", GUIDLookup = true, GUIDLookupTable = "POSEmployeeGroup")]
        public Int64 POSEmployeeGroupID { get; set; }

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Employee", GUIDLookup = true, GUIDLookupTable = "Employee")]
        public Int64 EmployeeID { get; set; }
    }
}
