/*
 * Request header for promotional pricing, carrying customer, group, creditor, warehouse, delivery
 * and date context with a list of lines to price. Clone returns a copy with a new Lines list that
 * holds clones of each line, so edits to the copy's lines leave the source's lines unchanged.
 * Other reference members, such as SalesOrderHistory, are shared between the copy and the source.
 */
using System;
using System.Collections.Generic;
using System.Data;

namespace LANTAVIA.Entities
{
  public class cls_GetPromoPriceHeader
  {
    public cls_GetPromoPriceHeader Clone()
    {
      var newCls = (cls_GetPromoPriceHeader)MemberwiseClone();
      // MemberwiseClone copied the Lines reference, so a fresh list is needed before the cloned
      // lines are added; the loop below needs the source's Lines to be non-null.
      newCls.Lines = new List<cls_GetPromoPriceLine>();
      foreach (var item in Lines)
      {
        newCls.Lines.Add(item.Clone());
      }
      return newCls;
    }

        public DateTime PriceDate { get; set; }
        public DateTime OrderDate { get; set; }
        public long CustomerID { get; set; } = 0;
        public long CustomerGroupID { get; set; } = 0;
        public long AltCustomerGroupID { get; set; } = 0;
        public long ParentID { get; set; } = 0;
        public long CreditorID { get; set; } = 0;
        public long CreditorGroupID { get; set; } = 0;
        public bool IsSalesOrder { get; set; } = false;
        public long PromoProductID { get; set; }
        public long WarehouseID { get; set; } = 0;
        public DateTime DebtorFixedPricingDate { get; set; }
        public long PickupDeliveryAreaID { get; set; } = 0;
        public List<cls_GetPromoPriceLine> Lines { get; set; } = new List<cls_GetPromoPriceLine>();

        /// <summary>
        /// Nullable and with no initializer, so it is null unless a caller assigns a view.
        /// </summary>
        public DataView? SalesOrderHistory { get; set; }
    public long DeliveryRunID { get; set; } = 0;
    }

}
