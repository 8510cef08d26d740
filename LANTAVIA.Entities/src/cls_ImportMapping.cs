/*
 * Stores one mapping entry of a given type, tied to a reference ID, with its mapping data,
 * description, a numeric field, a flag field, active state and audit fields. It has no behaviour,
 * and new instances start active.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_ImportMapping
    {
         public Int64 ID { get; set; } = 0;
         public Int32 MappingType { get; set; } = 0;
         public Int64 ReferenceID { get; set; } = 0;
         public string MappingData { get; set; } = "";
         public string Description { get; set; } = "";
         public Double Numfield1 { get; set; } = 0;
         public Int32 Flagfield1 { get; set; } = 0;
         public YesNoType Active { get; set; } = YesNoType.Yes;
         public DateTime CreatedDate { get; set; }
         public Int64 CreatedByID { get; set; } = 0;
         public DateTime LastUpdatedDate { get; set; }
         public Int64 LastUserID { get; set; } = 0;
    }
}
