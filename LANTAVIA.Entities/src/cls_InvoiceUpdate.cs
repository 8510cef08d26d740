using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Invoice being posted, with its BAS details.
    /// </summary>
    public class cls_InvoiceUpdate
    {
        public cls_FMS_InvoiceHeader InvoiceHeader { get; set; } = new cls_FMS_InvoiceHeader();
        public cls_FMS_BAS_Detail[] BAS_Detail { get; set; } = Array.Empty<cls_FMS_BAS_Detail>();
    }
}
