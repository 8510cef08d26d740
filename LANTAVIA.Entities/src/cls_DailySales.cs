using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for daily sales.
    /// </summary>
    public class cls_DailySales
    {
    }
}
