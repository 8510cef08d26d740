/*
 * Holds a property set attached to one piece of equipment, with its value rows in Lines, each row
 * pointing back through EquipPropertyID.
 */
using System.Collections.Generic;
using System;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_EquipProperty
    {
        //Fields of Equipment Property. Ref: LANTAVIA_VALLATRO_EquipProperty
        public long ID { get; set; } = 0;
        public long EquipmentID { get; set; } = 0;
        public long PropertySetID { get; set; } = 0;
        public long EnteredByID { get; set; } = 0;
        public DateTime EnteredDate { get; set; } = DateTime.MinValue;
        public DateTime UpdatedDate { get; set; } = DateTime.MinValue;
        public long UpdatedByID { get; set; } = 0;

        /// <summary>
        /// Lines starts as an empty list, so a new record can be filled without a null check.
        /// </summary>
        public List<cls_VALLATRO_EquipPropertyLine> Lines { get; set; } = new List<cls_VALLATRO_EquipPropertyLine>();
    }
}
