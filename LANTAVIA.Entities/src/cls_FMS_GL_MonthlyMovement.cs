using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Month-to-date movement and budget of a GL account and location for one GL period.
    /// </summary>
    public class cls_FMS_GL_MonthlyMovement
    {
        public decimal BudgetAmount { get; set; }
        public long CurrencyID { get; set; }
        public decimal EOYMovementAmount { get; set; }
        public long GLAccountID { get; set; }
        public long GLLocationID { get; set; }
        public long GLPeriodID { get; set; }
        public decimal MTDMovementAmount { get; set; }
        public decimal RevisedAmount { get; set; }
    }
}
