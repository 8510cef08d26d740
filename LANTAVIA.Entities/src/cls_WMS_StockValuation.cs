/*
 * Records one stock valuation run for a principal and warehouse on a valuation date, with the
 * stocktake it refers to, an exported flag and update audit fields.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_StockValuation] table.
    /// </summary>
    public class cls_WMS_StockValuation
    {
        public long ID { get; set; }
        public DateTime Lastupdated { get; set; }
        public long UpdatedByID { get; set; }
        public long PrincipalID { get; set; }
        public DateTime ValuationDate { get; set; }
        public long WarehouseID { get; set; }
        public long StocktakeID { get; set; }
        public YesNoType ExportedFlag { get; set; }
    }
}
