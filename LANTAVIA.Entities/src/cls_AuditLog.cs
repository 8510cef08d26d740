/*
 * Records one audit entry: who acted, from which IP address and machine name, and when; the source
 * and action enums; a reference code and ID; a language and standard message ID; free text; and a
 * version string.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_AuditLog
{
    public long ID { get; set; }

    public long UserID { get; set; }

    public string SourceIPAddress { get; set; } = "";

    public string SourcePCName { get; set; } = "";

    public DateTime AuditTime { get; set; }

    /// <summary>
    /// SourceEnum and ActionEnum are typed enums here, while cls_AuditLog_StandardMessage stores
    /// the same pair as ints.
    /// </summary>
    public ENumAuditLog_SourceName SourceEnum { get; set; }

    public EnumAuditLog_Action ActionEnum { get; set; }

    public string ReferenceCode { get; set; } = ""; //this will be the invoice/order/manifest etc..

    public long LangID { get; set; }

    public long AuditLogStandardMessageID { get; set; }

    public long ReferenceID { get; set; } //respective ID like manifestID/invoiceOrderID or processprofile ID etc. 

    public string Description { get; set; } = "";

    public string VersionNumber { get; set; } = "";
}
