/*
 * Holds a pre-delivery confirmation for one sender or receiver on one manifest, with the
 * manifest's start and finish dates, a consignment delivery date, who it was booked with, audit
 * stamps and its lines, and checks a date against that manifest window.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_PreDeliveryConfirmation] table.
    /// </summary>
    public class cls_TMS_PreDeliveryConfirmation
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public string _SenderReceiverName { get; set; } = "";
        public long SenderReceiverID { get; set; }
        public DateTime ManifestStartDate { get; set; }
        public DateTime ManifestFinishDate { get; set; }
        public DateTime ConsignmentDeliveryDate { get; set; }
        public DateTime DateCreated { get; set; }
        public long CreatedByID { get; set; }
        public DateTime LastUpdated { get; set; }
        public long UpdatedByID { get; set; }
        public string BookedWith { get; set; } = "";
        public string _SenderReceiverCode { get; set; } = "";
        public List<cls_TMS_PreDeliveryConfirmationLine> Lines { get; set; } = new List<cls_TMS_PreDeliveryConfirmationLine>();
        public string _ManifestNumber { get; set; } = "";

        /// <summary>
        /// True when the date falls within the manifest's start and finish dates, both days included.
        /// </summary>
        public bool IsWithinManifestDeliveryDates(DateTime dteDate)
        {
            // Comparing .Date drops the time of day on all three values, so with a start of day 3
            // at 09:00 and a finish of day 5 at 08:00, any time on day 5 passes; if the start
            // falls after the finish, no date passes.
            return dteDate.Date >= ManifestStartDate.Date && dteDate.Date <= ManifestFinishDate.Date;
        }
    }
}
