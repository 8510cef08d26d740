using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor invoice included in an export (FMS_CreditorInvoiceExportLines table).
    /// </summary>
    public class cls_FMS_CreditorInvoiceExportLines
    {
        public long ID { get; set; }
        public long CreditorInvID { get; set; }
        public long HeaderID { get; set; }
    }
}
