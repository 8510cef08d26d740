/*
 * Holds a customer's special price for a product and unit between a start and end date, plus an
 * active flag and last-update details.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SpecialPrice
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long UOMID { get; set; }
        public long CustomerID { get; set; }
        public double Price { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        /// <summary>
        /// New instances start active.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public long UserID { get; set; }
    }
}
