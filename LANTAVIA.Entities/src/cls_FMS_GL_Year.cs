/*
 * Describes one GL year by code, description, date range and status; GL periods point back to it
 * through their YearID.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL (financial) year.
    /// </summary>
    public class cls_FMS_GL_Year
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public long YearStatusID { get; set; }
    }
}
