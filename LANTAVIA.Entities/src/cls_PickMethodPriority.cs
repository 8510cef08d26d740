/*
 * Ranks one pick method for a principal. PickMethodID and PickMethodEnum both name the method, and
 * this class does not keep them in step.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [PickMethodPriority] table.
    /// </summary>
    public class cls_PickMethodPriority
    {
        public long ID { get; set; }
        public long PickMethodID { get; set; }
        public EnumPickMethod PickMethodEnum { get; set; }
        public int Ranking { get; set; }
        public long PrincipalID { get; set; }
    }
}
