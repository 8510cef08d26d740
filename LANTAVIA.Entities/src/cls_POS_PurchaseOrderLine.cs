/*
 * Wraps a cls_PurchaseOrderLine for data binding, passing most bindable properties straight
 * through to the wrapped line and one to an alternate UOM object. The line stores quantities as
 * double, and the wrapper converts them to and from decimal. Setting either received quantity
 * updates the other through the line's _UOMConvQty factor, so the received quantity and the SOH
 * received quantity stay consistent.
 */
using System;
using System.ComponentModel;
using static LANTAVIA.Enums.enEnums;

namespace LANTAVIA.Entities
{
    public class cls_POS_PurchaseOrderLine
    {
        /// <summary>
        /// The given line replaces the default instance from the property initializer; every
        /// pass-through property reads and writes this same object, so edits land on the line the
        /// caller passed in.
        /// </summary>
        public cls_POS_PurchaseOrderLine(cls_PurchaseOrderLine typLine)
        {
            PurchaseOrderLineObject = typLine;
        }
        [Bindable(false)]
        public int NoLabels { get; set; }
        [Bindable(false)]
        public int SmallLabel { get; set; }

        [Browsable(false)]
        [Bindable(false)]
        public cls_PurchaseOrderLine PurchaseOrderLineObject { get; set; } = new cls_PurchaseOrderLine();
        
        [Bindable(true)]
        public string LineNumber
        {
            get { return PurchaseOrderLineObject.LineNumber; }
            set { PurchaseOrderLineObject.LineNumber = value; }
        }
        [Bindable(true)]
        public string ProductCode
        {
            get { return PurchaseOrderLineObject._ProductCode; }
            set { PurchaseOrderLineObject._ProductCode = value; }
        }

        [Bindable(true)]
        public string ProductDesc
        {
            get { return PurchaseOrderLineObject.ProductDesc; }
            set { PurchaseOrderLineObject.ProductDesc = value; }
        }

        [Bindable(true)]
        public string UOMCode
        {
            get { return PurchaseOrderLineObject._ProductUOMCode; }
            set { PurchaseOrderLineObject._ProductUOMCode = value; }
        }

        [Bindable(true)]
        public decimal QtyOrdered
        {
            get { return (decimal)PurchaseOrderLineObject.QtyOrdered; }
            set { PurchaseOrderLineObject.QtyOrdered = (double)value; }
        }

        [Bindable(true)]
        public string SOHUOMCode
        {
            // Unlike the other pass-through properties, this reads and writes SOHUOM rather than
            // the wrapped line.
            get { return SOHUOM._UOM_Code; }
            set { SOHUOM._UOM_Code = value; }
        }

        [Bindable(true)]
        public decimal SOHQtyOrdered
        {
            get { return (decimal)(PurchaseOrderLineObject.SOHQtyOrdered); }
            set
            {
                PurchaseOrderLineObject.SOHQtyOrdered = (double)value;
            }
        }


        [Bindable(true)]
        public decimal QtyReceived
        {
            get { return (decimal)(PurchaseOrderLineObject.QtyReceived); }
            set
            {
                // A zero conversion factor is treated as 1 and written back to the line, so the
                // SOH quantity then equals the received quantity.
                if (PurchaseOrderLineObject._UOMConvQty == 0)
                {
                    PurchaseOrderLineObject._UOMConvQty = 1;
                }
                PurchaseOrderLineObject.QtyReceived = (double)value;
                // Example: receiving 3 with a factor of 12 sets SOHQtyReceived to 36.
                PurchaseOrderLineObject.SOHQtyReceived = ((double)PurchaseOrderLineObject.QtyReceived * (double)PurchaseOrderLineObject._UOMConvQty);
            }
        }

        [Bindable(true)]
        public decimal SOHQtyReceived
        {
            get { return (decimal)(PurchaseOrderLineObject.SOHQtyReceived); }
            set
            {
                if (PurchaseOrderLineObject._UOMConvQty == 0)
                {
                    PurchaseOrderLineObject._UOMConvQty = 1;
                }
                PurchaseOrderLineObject.SOHQtyReceived = (double)value;
                // Zero is handled directly, setting QtyReceived to 0 without dividing.
                if (value == 0)
                {
                    PurchaseOrderLineObject.QtyReceived = 0;
                }
                else
                {
                    // Example: 36 SOH units with a factor of 12 gives 3, while 10 with a factor of
                    // 3 gives 3.333333 after rounding to six places.
                    decimal decVal = Convert.ToDecimal(PurchaseOrderLineObject.SOHQtyReceived) / PurchaseOrderLineObject._UOMConvQty;
                    PurchaseOrderLineObject.QtyReceived = (double)clsNumbers.RoundNumber(decVal, 6);
                }
            }
        }

        /// <summary>
        /// Defaults to a new cls_ProdAltUOM, so SOHUOMCode can be read and set before any unit is
        /// assigned.
        /// </summary>
        [Bindable(false)]
        public cls_ProdAltUOM SOHUOM { get; set; } = new cls_ProdAltUOM();
    }
}
