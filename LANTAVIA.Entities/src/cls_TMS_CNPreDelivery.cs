/*
 * Holds a pre-delivery record for a sender or receiver: its confirmation result, who it was booked
 * with, a BookinDate, creation and update stamps, and its lines, which start as an empty list.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_CNPreDelivery] table.
    /// </summary>
    public class cls_TMS_CNPreDelivery
    {
        public long ID { get; set; }
        public List<cls_TMS_CNPreDeliveryLine> CNPreDeliveryLines { get; set; } = new List<cls_TMS_CNPreDeliveryLine>();
        public long ConfirmationResultID { get; set; }
        public long SenderReceiverID { get; set; }
        public DateTime DateCreated { get; set; }
        public long CreatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long UpdatedByID { get; set; }
        public string BookedWith { get; set; } = "";
        public DateTime BookinDate { get; set; }
    }
}
