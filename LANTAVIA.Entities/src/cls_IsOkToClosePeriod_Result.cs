/*
 * Serializable result of checking whether a period may close: an enum outcome, a child code and a
 * reason text.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    [Serializable()]
    public class cls_IsOkToClosePeriod_Result
    {
        public EnumIsOkToClosePeriod Result { get; set; }
        public String ChildCode { get; set; } = "";
        public String Reason { get; set; } = "";
    }
}
