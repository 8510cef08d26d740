/*
 * Reports a special price lookup: price, whether one was found, a message and its date range.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SpecialPriceResult
    {
        public decimal Price { get; set; }
        public bool PriceFound { get; set; }
        /// <summary>
        /// Starts as an empty string, so it is not null unless set.
        /// </summary>
        public String Message { get; set; } = "";
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
    }
}
