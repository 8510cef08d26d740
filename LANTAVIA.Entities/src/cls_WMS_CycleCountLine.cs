using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for cycle count line.
    /// </summary>
    public class cls_WMS_CycleCountLine
    {
        public long PrincipalID { get; set; }
        public long ProductID { get; set; }
    }
}
