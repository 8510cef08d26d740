using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Custom values of one creditor (CreditorCustomField table); the list starts empty.
    /// </summary>
    public class cls_CreditorCustomFields
    {
        public long ID { get; set; }
        public long CreditorID { get; set; }
        public int CustomFieldNo { get; set; }
        public List<cls_CreditorCustomField> CustomFieldValues { get; set; } = new List<cls_CreditorCustomField>();
    }
}
