using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Named template of event setups (EventSetupTemplate table).
    /// </summary>
    public class cls_EventSetupTemplate
    {
        public long ID { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public string TemplateName { get; set; } = "";
    }
}
