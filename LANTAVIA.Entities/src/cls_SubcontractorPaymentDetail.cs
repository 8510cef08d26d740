/*
 * Holds one working day on a subcontractor payment: date, hours, hourly rate, type, notes and an
 * Override flag, linked to its header by ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SubcontractorPaymentDetail] table.
    /// </summary>
    public class cls_SubcontractorPaymentDetail
    {
        public long ID { get; set; }
        public long SubcontractorPaymentHeaderID { get; set; }
        public DateTime WorkingDate { get; set; }
        public double WorkingHours { get; set; }
        public decimal HourlyRate { get; set; }
        public long TypeID { get; set; }
        public string LineNotes { get; set; } = "";
        /// <summary>
        /// LineTotalCost is a string, not a number, so summing it needs parsing first.
        /// </summary>
        public string LineTotalCost { get; set; } = "";
        public YesNoType Override { get; set; }
    }
}
