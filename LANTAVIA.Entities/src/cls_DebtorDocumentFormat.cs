using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// The form a debtor's documents of one report item print and e-mail with, and the data wizard
    /// report that replaces the attachment listing (DebtorDocumentFormat table).
    /// </summary>
    public class cls_DebtorDocumentFormat
    {
        public long ID { get; set; }
        public long DebtorID { get; set; }
        public long ReportItemID { get; set; }
        public long PrintFormID { get; set; }
        public long EmailFormID { get; set; }
        public long DataWizardReportID { get; set; }
    }
}
