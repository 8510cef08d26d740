/*
 * Describes a named, activatable POS terminal group in the POSTerminalGroup table. ID is not
 * synchronised, while name, description and active flag are.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [Table("POSTerminalGroup", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSTerminalGroup : cls_Sync
    {
        [Field(Sync = false)]
        public Int64 ID = 0;
        [Field(Sync = true)]
        public String Name = "";
        [Field(Sync = true)]
        public String Description = "";
        [Field(Sync = true)]
        public YesNoType Active = YesNoType.Yes;

        public cls_POSTerminalGroup()
        {

        }
    }
}
