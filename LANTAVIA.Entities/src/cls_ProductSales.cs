using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Sales totals of a product.
    /// </summary>
    public class cls_ProductSales
    {
        public double TotalSalesQty { get; set; }
        public double TotalSalesPrice { get; set; }
    }
}
