/*
 * Holds a route's code, description, distance, trip time, depot, flags and audit fields, plus its
 * lines kept in a dictionary.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [RouteHeader] table.
    /// </summary>
    public class cls_RouteHeader
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public string Description { get; set; } = "";
        public decimal TotalKm { get; set; }
        /// <summary>
        /// IsLocal and IsShipping are ints, while Active and NonStandardFlag use YesNoType.
        /// </summary>
        public int IsLocal { get; set; }
        public long DepotID { get; set; }
        public YesNoType Active { get; set; }
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByID { get; set; }
        public DateTime CreatedDate { get; set; }
        public long CreatedByID { get; set; }
        public int IsShipping { get; set; }
        public decimal TripTime { get; set; }
        public YesNoType NonStandardFlag { get; set; }
        /// <summary>
        /// Keyed by int. Each cls_RouteLines also holds RouteHeaderID and Sequence, and nothing
        /// here ties the key to either. A repeated key throws on Add.
        /// </summary>
        public Dictionary<int, cls_RouteLines> RouteLines { get; set; } = new Dictionary<int, cls_RouteLines>();
    }
}
