using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Container linked to a creditor invoice (FMS_CreditorInvoiceContainer table).
    /// </summary>
    public class cls_FMS_CreditorInvoiceContainer
    {
        public long ID { get; set; }
        public string ContainerNo { get; set; } = "";
        public long CreditorInvoiceID { get; set; }
        public long ManifestID { get; set; }
    }
}
