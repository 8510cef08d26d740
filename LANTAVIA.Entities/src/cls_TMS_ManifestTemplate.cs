/*
 * Extends cls_TMS_Manifest with per-weekday pickup flags, auto-create settings and a code and
 * description, inheriting every manifest member.
 */
using LANTAVIA.Enums;

using System;
using System.ComponentModel.DataAnnotations;


namespace LANTAVIA.Entities
{
    /// <summary>
    /// Inherits Clone, which keeps the runtime type, so cloning a template returns a template
    /// instance typed as cls_TMS_Manifest.
    /// </summary>
    public class cls_TMS_ManifestTemplate : cls_TMS_Manifest
    {
        public YesNoType Pickup_Monday { get; set; }
        public YesNoType Pickup_Tuesday { get; set; }
        public YesNoType Pickup_Wednesday { get; set; }
        public YesNoType Pickup_Thursday { get; set; }
        public YesNoType Pickup_Friday { get; set; }
        public YesNoType Pickup_Saturday { get; set; }
        public YesNoType Pickup_Sunday { get; set; }
        public YesNoType AutoCreate { get; set; }
        public DateTime AutoCreate_StartDate { get; set; }
        public DateTime AutoCreate_EndDate { get; set; }
        public int AutoCreate_DaysPriorToPickup { get; set; }


        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
    }
}
