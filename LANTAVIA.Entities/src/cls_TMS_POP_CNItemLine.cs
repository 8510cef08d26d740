/*
 * Records one consignment item line within a POP: manifest line, reason and note, processing time,
 * and tail-lift and side-loader flags.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [TMS_POP_CNItemLine] table.
    /// </summary>
    public class cls_TMS_POP_CNItemLine
    {
        public long ID { get; set; }
        public long ManifestLineID { get; set; }
        public long CNItemLineID { get; set; }
        public long ReasonID { get; set; }
        public long _FreightTypeID { get; set; }
        public long _ConsignmentID { get; set; }
        public YesNoType TailLiftOnPickupFlag { get; set; }
        /// <summary>
        /// Each flag has an underscore-prefixed _Consign twin; they are separate values and nothing
        /// here copies one to the other.
        /// </summary>
        public YesNoType _ConsignTailLiftOnPickupFlag { get; set; }
        public YesNoType SideLoaderOnPickupFlag { get; set; }
        public YesNoType _ConsignSideLoaderOnPickupFlag { get; set; }
        public DateTime ProcessedDatetime { get; set; }
        public string ReasonNote { get; set; } = "";
        public long POPID { get; set; }
    }
}
