using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL budget of an account and location for a GL year.
    /// </summary>
    public class cls_FMS_GL_Budget
    {
        public long GLAccountID { get; set; }
        public long GLLocationID { get; set; }
        public long GLYearID { get; set; }
    }
}
