/*
 * Carries the inputs of a purchase price lookup: supplier, product, group, style, unit, quantity
 * and search date.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_PurchasePriceSearch
    {
        public long SupplierID { get; set; }
        public long ProductID { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductStyleID { get; set; }
        public long UnitOfMeasureID { get; set; }
        public decimal Qty { get; set; }
        public DateTime SearchDate { get; set; }

        /// <summary>
        /// Leaves every ID and Qty at zero and SearchDate at DateTime.MinValue.
        /// </summary>
        public cls_PurchasePriceSearch() { }

        /// <summary>
        /// ProductStyleID comes last and defaults to 0, even though it sits before UnitOfMeasureID
        /// in the property order.
        /// </summary>
        public cls_PurchasePriceSearch(long lSupplierID, long lProductID, long lProductGroupID, long lUOMID, decimal decQty, DateTime dteSearchDate, long lProductStyleID = 0)
        {
            SupplierID = lSupplierID;
            ProductID = lProductID;
            ProductGroupID = lProductGroupID;
            UnitOfMeasureID = lUOMID;
            Qty = decQty;
            SearchDate = dteSearchDate;
            ProductStyleID = lProductStyleID;
        }
    }
}
