/*
 * Audit entry for one change to a pricing header and code: the user, source IP address and PC
 * name, a description, the change and effective dates, language, and a display user name.
 */
using System;
using System.ComponentModel;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
  public class cls_PricingAuditLog
  {
    public long ID { get; set; }
        public long PricingHeaderID { get; set; }
        public long PricingCodeID { get; set; }
        public DateTime EffectiveDate { get; set; }
        public long UserID { get; set; }
        public string SourceIPAddress { get; set; } = "";
        public string SourcePCName { get; set; } = "";
        public string Description { get; set; } = "";
        public DateTime ChangeDate { get; set; }
        public long LangID { get; set; }

        public string _UserName { get; set; } = "";

    }
}
