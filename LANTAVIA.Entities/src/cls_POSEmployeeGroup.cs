/*
 * Holds a synced POS employee group with its name, description and two yes/no flags, both
 * defaulting to Yes. The group's function list is attached locally, flagged Sync = false.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("POSEmployeeGroup", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSEmployeeGroup : cls_Sync
    {
        private string _sName = "";
        private List<cls_POSEmployeeGroupFunction> _typPOSEmployeeGroupFunctions = new List<cls_POSEmployeeGroupFunction>();

        [Field(Sync = false)]
        public Int64 ID { get; set; }

        [Field(Sync = true)]
        public new string Name
        {
            get { return _sName; }
            set { _sName = value; }
        }

        [Field(Sync = true)]
        public string Description { get; set; } = "";

        [Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;

        [Field(Sync = true)]
        public YesNoType NotLoggedInGroup { get; set; } = YesNoType.Yes;

        [Field(Sync = false)]
        public List<cls_POSEmployeeGroupFunction> POSEmployeeGroupFunctions
        {
            get { return _typPOSEmployeeGroupFunctions; }
            set { _typPOSEmployeeGroupFunctions = value; }
        }
    }
}
