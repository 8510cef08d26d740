using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Invoicing settings of an account.
    /// </summary>
    public class cls_InvoiceInfo
    {
        public long ID { get; set; }
        public YesNoType ConsolidateInv { get; set; }
    }
}
