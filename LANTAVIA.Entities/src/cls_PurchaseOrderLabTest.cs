/*
 * Holds one lab test charged on a purchase order line, with ordered, received and back-ordered
 * quantities, unit and extended cost, tax and line total. No totals are computed here. ManualPrice
 * is an int rather than the YesNoType used on the purchase order line.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseOrderLabTest
    {
        public long ID { get; set; }
        public long PurchaseOrderLineID { get; set; }
        public long TestID { get; set; }
        public double QtyOrdered { get; set; }
        public double UnitCost { get; set; }
        public double ExtCost { get; set; }
        public double TaxAmount { get; set; }
        public long TaxID { get; set; }
        public long PurchaseCategoryID { get; set; }
        public double LineTotal { get; set; }
        public String Notes { get; set; } = "";
        public int ManualPrice { get; set; }
        public double QtyReceived { get; set; }
        public double QtyBackOrder { get; set; }
    }
}
