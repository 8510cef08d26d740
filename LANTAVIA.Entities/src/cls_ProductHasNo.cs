using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for product has no.
    /// </summary>
    public class cls_ProductHasNo
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long HasNoID { get; set; }
    }
}
