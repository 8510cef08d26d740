using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Year-to-date movement of a GL account and location for one GL year.
    /// </summary>
    public class cls_FMS_GL_YearlyMovement
    {
        public long CurrencyID { get; set; }
        public decimal EOYMovementAmount { get; set; }
        public long GLAccountID { get; set; }
        public long GLLocationID { get; set; }
        public long GLYearID { get; set; }
        public decimal YTDMovementAmount { get; set; }
    }
}
