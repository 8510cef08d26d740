using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for manifest times.
    /// </summary>
    public class cls_TMS_ManifestTimes
    {
    }
}
