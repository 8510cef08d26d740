using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL (financial) year.
    /// </summary>
    public class cls_FMS_GL_Year
    {
        public DateTime StartDate { get; set; }
    }
}
