using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product bin class.
    /// </summary>
    public class cls_ProductBinClass
    {
    }
}
