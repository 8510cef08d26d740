/*
 * Holds one line of a third-party document, linked back through ThirdPartyDocumentID, with
 * product, warehouse, quantity, unit price and its own discount, subtotal, tax and total.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [ThirdPartyDocumentLine] table.
    /// </summary>
    public class cls_ThirdPartyDocumentLine
    {
        public long ID { get; set; }
        public string ProductNumber { get; set; } = "";
        public string ProductDescription { get; set; } = "";
        /// <summary>
        /// Quantity is double while prices and totals are decimal, so multiplying them needs a
        /// cast.
        /// </summary>
        public double Quantity { get; set; }
        public long ThirdPartyDocumentID { get; set; }
        public string ProductWarehouse { get; set; } = "";
        public string UnitOfMeasure { get; set; } = "";
        public decimal UnitPrice { get; set; }
        public string PriceUOM { get; set; } = "";
        public decimal DiscountPercent { get; set; }
        public decimal SubTotal { get; set; }
        public decimal TaxTotal { get; set; }
        public decimal TotalAmount { get; set; }
    }
}
