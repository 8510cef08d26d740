using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One numbered custom value of a debtor; CustomFieldCount is the number of CustomFieldN columns.
    /// </summary>
    public class cls_DebtorCustomField
    {
        public string CustomField { get; set; } = "";
        public const int CustomFieldCount = 40;
        public long CustomFieldNo { get; set; }
    }
}
