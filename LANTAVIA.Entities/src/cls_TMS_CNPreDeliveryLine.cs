/*
 * Holds one consignment in a pre-delivery record, linked by CNPreDeliveryID, with its confirmed
 * delivery date and notes; an unset date reads as DateTime.MinValue.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_CNPreDeliveryLine] table.
    /// </summary>
    public class cls_TMS_CNPreDeliveryLine
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long CNPreDeliveryID { get; set; }
        public DateTime ConfirmedDeliveryDate { get; set; }
        public string Notes { get; set; } = "";
    }
}
