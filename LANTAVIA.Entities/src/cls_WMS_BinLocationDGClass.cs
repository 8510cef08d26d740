using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for bin location dgclass.
    /// </summary>
    public class cls_WMS_BinLocationDGClass
    {
        public long ID { get; set; }
        public long BinLocationID { get; set; }
        public long DGClassID { get; set; }
    }
}
