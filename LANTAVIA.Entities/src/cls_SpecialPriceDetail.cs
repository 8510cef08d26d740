/*
 * Holds the product, unit, customer and date range that identify a special price.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SpecialPriceDetail
    {
        public long ProductID { get; set; }
        public long UOMID { get; set; }
        public long CustomerID { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
    }
}
