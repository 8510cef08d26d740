using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for bin location allergen.
    /// </summary>
    public class cls_WMS_BinLocationAllergen
    {
        public long ID { get; set; }
        public long BinLocationID { get; set; }
        public long AllergenID { get; set; }
    }
}
