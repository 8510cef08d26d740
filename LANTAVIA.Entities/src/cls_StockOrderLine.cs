using LANTAVIA.Enums;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Represents a line in a stock order.
    /// </summary>
    public class cls_StockOrderLine
    {
        /// <summary>
        /// Gets or sets the unique identifier for the stock order line.
        /// </summary>
        public Int64 ID { get; set; }

        /// <summary>
        /// Gets or sets the stock order ID.
        /// </summary>
        public Int64 StockOrderID { get; set; }

        /// <summary>
        /// Gets or sets the product ID.
        /// </summary>
        public Int64 ProductID { get; set; }

        /// <summary>
        /// Gets or sets the ordered quantity.
        /// </summary>
        public Double QtyOrdered { get; set; }

        /// <summary>
        /// Gets or sets the product UOM ID.
        /// </summary>
        public Int64 ProductUOMID { get; set; }

        /// <summary>
        /// Gets or sets the ordered quantity to the nearest SOH.
        /// </summary>
        public Double SOHQtyOrdered { get; set; }

        /// <summary>
        /// Gets or sets the confirmed quantity.
        /// </summary>
        public Double QtyConfirmed { get; set; }

        /// <summary>
        /// Gets or sets the confirmed quantity to the nearest SOH.
        /// </summary>
        public Double SOHQtyConfirmed { get; set; }

        /// <summary>
        /// Gets or sets the received quantity.
        /// </summary>
        public Double QtyReceived { get; set; }

        /// <summary>
        /// Gets or sets the received quantity to the nearest SOH.
        /// </summary>
        public Double SOHQtyReceived { get; set; }

        /// <summary>
        /// Gets or sets the original ETA date.
        /// </summary>
        public DateTime OriginalDate { get; set; }

        /// <summary>
        /// Gets or sets the shipping date.
        /// </summary>
        public DateTime ShippingDate { get; set; }

        /// <summary>
        /// Gets or sets the line status ID.
        /// </summary>
        public Int64 LineStatusID { get; set; }

        /// <summary>
        /// Gets or sets the estimated arrival date (ETA).
        /// </summary>
        public DateTime ETADate { get; set; }

        /// <summary>
        /// Gets or sets the customer order ID this stock order was generated from.
        /// </summary>
        public Int64 CustomerOrderID { get; set; }

        /// <summary>
        /// Gets or sets the unit cost.
        /// </summary>
        public Double UnitCost { get; set; }

        /// <summary>
        /// Gets or sets the job number ID.
        /// </summary>
        public Int64 JobNoID { get; set; }

        /// <summary>
        /// Gets or sets the original stock order line ID.
        /// </summary>
        public Int64 OrigStockOrderLineID { get; set; }

        /// <summary>
        /// Gets or sets the service quantity.
        /// </summary>
        public Double ServiceQuantity { get; set; }

        /// <summary>
        /// Gets or sets the service ID.
        /// </summary>
        public Int64 ServiceID { get; set; }

        /// <summary>
        /// Gets or sets the service rate.
        /// </summary>
        public Double ServiceRate { get; set; }

        /// <summary>
        /// Gets or sets the fixed service amount.
        /// </summary>
        public Double FixedServiceAmount { get; set; }

        /// <summary>
        /// Gets or sets the service UOM ID.
        /// </summary>
        public Int64 ServiceUOMID { get; set; }

        /// <summary>
        /// Gets or sets the line extended cost.
        /// </summary>
        public Double LineExtendedCost { get; set; }

        /// <summary>
        /// Gets or sets the line tax.
        /// </summary>
        public Double Tax { get; set; }

        /// <summary>
        /// Gets or sets the line total.
        /// </summary>
        public Double LineTotal { get; set; }

        /// <summary>
        /// Gets or sets the tax ID.
        /// </summary>
        public Int64 TaxID { get; set; }

        /// <summary>
        /// Gets or sets the GM purchase order ID.
        /// </summary>
        public Int64 GMPurchaseOrderID { get; set; }

        /// <summary>
        /// Gets or sets the customer ordered quantity.
        /// </summary>
        public decimal CustomerOrderedQty { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the line is manually overridden.
        /// </summary>
        public YesNoType ManualOverride { get; set; }

        /// <summary>
        /// Gets or sets the unit sell.
        /// </summary>
        public Double UnitSell { get; set; }

        /// <summary>
        /// Gets or sets the external height of the product.
        /// </summary>
        public Double ExternalHeight { get; set; }

        /// <summary>
        /// Gets or sets the external width of the product.
        /// </summary>
        public Double ExternalWidth { get; set; }

        /// <summary>
        /// Gets or sets the external length of the product.
        /// </summary>
        public Double ExternalLength { get; set; }

        /// <summary>
        /// Gets or sets the external cubic measurement of the product.
        /// </summary>
        public Double ExternalCubic { get; set; }

        /// <summary>
        /// Gets or sets the customer warehouse code this is being delivered to.
        /// </summary>
        public String? ExternalCustomerCode { get; set; }

        /// <summary>
        /// Gets or sets the external weight of the product.
        /// </summary>
        public Double ExternalWeight { get; set; }

        /// <summary>
        /// Gets or sets the receive zero flag.
        /// </summary>
        public YesNoType IsReceiveZero { get; set; }

        // The following fields are part of the item structure.
        /// <summary>
        /// The _ service uom type
        /// </summary>
        public eUOMType _ServiceUOMType { get; set; }
        /// <summary>
        /// The _ qty back order
        /// </summary>
        public Double _QtyBackOrder { get; set; }
        /// <summary>
        /// The _ traceability identifier
        /// </summary>
        public Int64 _TraceabilityID { get; set; }
        /// <summary>
        /// The _ tax percentage
        /// </summary>
        public Double _TaxPercentage { get; set; }

        /// <summary>
        /// The _ product code
        /// </summary>
        public String? _ProductCode { get; set; }
        /// <summary>
        /// The _ product group identifier
        /// </summary>
        public Int64 _ProductGroupID { get; set; }
        /// <summary>
        /// The _ deleted
        /// </summary>
        public Boolean _IsDeleted { get; set; }
        /// <summary>
        /// The _ product weight
        /// </summary>
        public decimal _ProductWeight { get; set; }
        /// <summary>
        /// The _ product volume
        /// </summary>
        public decimal _ProductVolume { get; set; }
        /// <summary>
        /// The _ product active
        /// </summary>
        public YesNoType _ProductActive { get; set; }
        /// <summary>
        /// The _ uomid
        /// </summary>
        public Int64 _UOMID { get; set; }

        /// <summary>
        /// Gets or sets the line number.
        /// </summary>
        public string LineNumber { get; set; } = "";

        /// <summary>
        /// Gets or sets the notes.
        /// </summary>
        public string Notes { get; set; } = "";

        /// <summary>
        /// Gets or sets the product description.
        /// </summary>
        public string ProductDesc { get; set; } = "";

        /// <summary>
        /// Gets or sets the customer line reference.
        /// </summary>
        public string CustomerLineRef { get; set; } = "";

        /// <summary>
        /// Gets or sets the customer ordered product code.
        /// </summary>
        public string CustomerOrderedProductCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the external invoice number.
        /// </summary>
        public string ExternalInvoiceNumber { get; set; } = "";

        /// <summary>
        /// Gets or sets the customer PO number.
        /// </summary>
        public string CustomerPONumber { get; set; } = "";

        /// <summary>
        /// Gets or sets the customer product code.
        /// </summary>
        public string CustomerProductCode { get; set; } = "";

        /// <summary>
        /// Gets or sets the customer line number.
        /// </summary>
        public string CustomerLineNo { get; set; } = "";
        /// <summary>
        /// Holds the list of batch detail lines that are attached to this warehosue line.
        /// </summary>
        public List<cls_StockOrderBatchDetail> BatchDetailLines { get; set; } = new List<cls_StockOrderBatchDetail>();

        /// <summary>
        /// Planned bin quantities for this line; initialised empty so it is never null on a new
        /// instance.
        /// </summary>
        public List<cls_StockOrderPrePlanning> PrePlanningLines { get; set; } = new List<cls_StockOrderPrePlanning>();
    }
}
