using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One printed line of a withholding tax form, totalling the tax lines of one tax type.
    /// </summary>
    public class cls_WTFormPrintLine
    {
        public cls_Param WTLineType { get; set; } = new cls_Param();
        public long TaxID { get; set; }
        public decimal PaymentAmount { get; set; }
        public decimal TaxAmount { get; set; }
        public DateTime DatePaid { get; set; }
    }
}
