using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Custom values of one debtor (DebtorCustomField table); the list starts empty.
    /// </summary>
    public class cls_DebtorCustomFields
    {
        public long ID { get; set; }
        public List<cls_DebtorCustomField> CustomFieldValues { get; set; } = new List<cls_DebtorCustomField>();
        public long DebtorID { get; set; }
    }
}
