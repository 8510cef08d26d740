using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for cycle count category.
    /// </summary>
    public class cls_WMS_CycleCountCategory
    {
        public int MinCounts { get; set; }
    }
}
