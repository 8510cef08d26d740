using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Shift a work centre prefers, in order of Preference.
    /// </summary>
    public class cls_MFG_WorkCentreShift
    {
        public long Preference { get; set; }
        public long ShiftID { get; set; }
        public long WorkCentreID { get; set; }
    }
}
