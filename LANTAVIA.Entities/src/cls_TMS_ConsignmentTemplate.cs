/*
 * Extends the consignment record into a reusable booking template with a code, description,
 * per-weekday pickup flags and auto-create settings: a start and end date and how many days before
 * pickup to create.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    //For Template Booking
    public class cls_TMS_ConsignmentTemplate : cls_TMS_Consignment
    {
        public string Code { get; set; } = ""; //Unique Code
        public string Description { get; set; } = "";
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

        /// <summary>
        /// Runs after the base constructor, so these empty arrays replace whatever it assigned to
        /// the line arrays and a new template's lines can be enumerated without null checks;
        /// Array.Empty returns one shared instance per type.
        /// </summary>
        public cls_TMS_ConsignmentTemplate()
        {
            this.ConsignmentLines = Array.Empty<cls_TMS_ConsignmentLine>();
            this.ExtraChargeLines = Array.Empty<cls_TMS_ConsignmentExtraCharges>();
        }
    }
}
