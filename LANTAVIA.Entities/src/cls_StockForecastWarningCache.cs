/*
 * Caches stock-on-hand figures per product by day: each cache maps a date to its lines, and each
 * line gives one product's end-of-day SOH quantity.
 */
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_StockForecastWarningCache
    {
        public cls_StockForecastWarningCache()
        {

        }
        /// <summary>
        /// SortedDictionary returns its keys in ascending date order and allows each date only
        /// once, so all lines for the same date go into that date's list.
        /// </summary>
        public SortedDictionary<DateTime, List<cls_StockForecastWarningCacheLine>> DateLines { get; set; } = new SortedDictionary<DateTime, List<cls_StockForecastWarningCacheLine>>() { };
        public long ID { get; set; }
        public long ProductID { get; set; }
        public DateTime LastCaptureActualData { get; set; }
    }

    public class cls_StockForecastWarningCacheLine
    {
        public cls_StockForecastWarningCacheLine()
        {

        }
        public long ID { get; set; }
        public long ProductID { get; set; }
        public DateTime EndOfDay { get; set; }
        public decimal SOHQty { get; set; }
        public string _ProductCode { get; set; }
        public string _ProductDesc { get; set; }
    }
}
