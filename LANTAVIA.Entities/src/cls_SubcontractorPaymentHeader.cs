/*
 * Holds a subcontractor payment: number, date, subcontractor, hourly rate, delivery and pickup
 * hours and costs, net, tax and total amounts, status, GL location, audit stamps, a Printed flag
 * and its day lines.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SubcontractorPaymentHeader] table.
    /// </summary>
    public class cls_SubcontractorPaymentHeader
    {
        public long ID { get; set; }
        public string PaymentNo { get; set; } = "";
        public DateTime PaymentDate { get; set; }
        public long SubcontractorID { get; set; }
        public decimal HourlyRate { get; set; }
        public string Notes { get; set; } = "";
        public decimal TotalDeliveryHours { get; set; }
        public decimal TotalPickupHours { get; set; }
        public decimal TotalDeliveryCost { get; set; }
        public decimal TotalPickupCost { get; set; }
        /// <summary>
        /// TotalAmount is double while the other totals are decimal, and nothing here computes any
        /// total from Detail.
        /// </summary>
        public double TotalAmount { get; set; }
        public long StatusID { get; set; }
        public long GLLocationID { get; set; }
        public long CreatedBy { get; set; }
        public long LastUpdatedBy { get; set; }
        public decimal NetAmount { get; set; }
        public decimal TotalTax { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime LastUpdated { get; set; }
        public YesNoType Printed { get; set; }
        /// <summary>
        /// Starts as the shared empty array, so it is not null at construction but cannot be added
        /// to; assign a new array to change the lines.
        /// </summary>
        public cls_SubcontractorPaymentDetail[] Detail { get; set; } = Array.Empty<cls_SubcontractorPaymentDetail>();
    }
}
