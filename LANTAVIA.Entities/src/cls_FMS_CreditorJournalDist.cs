using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL distribution line of a creditor journal (FMS_CreditorJournalDist table).
    /// </summary>
    public class cls_FMS_CreditorJournalDist
    {
        public long ID { get; set; }
        public double Amount { get; set; }
        public long CreditorJournalID { get; set; }
        public long CurrencyID { get; set; }
        public string Description { get; set; } = "";
        public double ForeignAmount { get; set; }
        public long GL_AccountID { get; set; }
        public long GL_LocationID { get; set; }
    }
}
