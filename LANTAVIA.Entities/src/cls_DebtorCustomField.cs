using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One numbered custom value of a debtor; CustomFieldCount is the number of CustomFieldN columns.
    /// </summary>
    public class cls_DebtorCustomField
    {
        public string CustomField { get; set; } = "";
        /// <summary>
        /// Number of CustomFieldN columns read and written; 40, as for product custom fields.
        /// </summary>
        public const int CustomFieldCount = 40;
        public long CustomFieldNo { get; set; }
    }
}
