/*
 * Plain data record linking a sender area to a receiver area, with a charge zone, distance in
 * kilometres and hours, audit fields, a list of linked customer rows and underscore code and
 * description strings.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_AreaToArea
    {
        public Int64 ID { get; set; }
        public Int64 SenderAreaID { get; set; }
        public Int64 ReceiverAreaID { get; set; }
        public Int64 ChargeZoneID { get; set; }
        public double NumberKMs { get; set; }
        public double NumberHours { get; set; }
        /// <summary>
        /// New instances start as reciprocal and active (Yes) until a caller sets otherwise.
        /// </summary>
        public YesNoType ReciprocalFlag { get; set; } = YesNoType.Yes;
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime DateCreated { get; set; }
        public Int64 CreatedByID { get; set; }
        public DateTime DateUpdated { get; set; }
        public Int64 UpdatedByID { get; set; }

        //Underscore fields are filled and used for display purposes
        public List<cls_AreaToAreaCustomer> Customers { get; set; }
        public String _SenderAreaCode { get; set; }
        public String _SenderAreaDesc { get; set; }
        public String _ReceiverAreaCode { get; set; }
        public String _ReceiverAreaDesc { get; set; }
        public String _ChargeZoneCode { get; set; }
        public String _ChargeZoneDesc { get; set; }
    }
}
