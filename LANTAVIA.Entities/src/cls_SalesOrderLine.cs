/*
 * Holds one sales order line: product, unit of measure, warehouse and tax references, ordered,
 * shipped and back-order quantities, prices, discount, tax, excise and totals, plus flags and
 * links to consignment, purchase order and invoice lines. Each property stands alone; no member
 * computes LineTotal, LineExtension or Tax from the others, so whoever fills the line sets them.
 * Several values also appear under an _Orig name, and nothing here keeps those pairs in step.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [SalesOrderLine] table.
    /// </summary>
    public class cls_SalesOrderLine
    {
        public long ID { get; set; }
        public double QtyShipped { get; set; }
        public long TaxID { get; set; }
        public string _ProductDesc { get; set; } = "";
        /// <summary>
        /// LineNumber is a string, so sorting lines by it orders them as text: "10" sorts before
        /// "9".
        /// </summary>
        public string LineNumber { get; set; } = "";
        public string _ProductCode { get; set; } = "";
        public string _ProductUOMCode { get; set; } = "";
        public double QtyOrdered { get; set; }
        /// <summary>
        /// _PackSize, UnitPrice and the other price, weight and volume members are decimal while
        /// quantities and amounts are double, so C# needs an explicit cast wherever the two meet in
        /// one expression.
        /// </summary>
        public decimal _PackSize { get; set; }
        public double BackOrderQty { get; set; }
        public decimal UnitPrice { get; set; }
        public double LineExtension { get; set; }
        public double DiscountAmount { get; set; }
        public double Tax { get; set; }
        public string _ExciseCode { get; set; } = "";
        public double LineTotal { get; set; }
        public string Comment { get; set; } = "";
        public long ProductID { get; set; }
        /// <summary>
        /// Starts as an empty list, not null, so batch details can be added directly.
        /// </summary>
        public List<cls_SalesOrderBatchDetail> BatchDetailLines { get; set; } = new List<cls_SalesOrderBatchDetail>();
        public double _OrigQtyOrdered { get; set; }
        /// <summary>
        /// An unset DateTime holds DateTime.MinValue, not null, so a date never assigned reads as
        /// that value.
        /// </summary>
        public DateTime DespatchDate { get; set; }
        public DateTime _OrigDespatchDate { get; set; }
        public double SOHQtyShipped { get; set; }
        public double SOHQtyOrdered { get; set; }
        public long PurchaseOrderLineID { get; set; }
        /// <summary>
        /// NonInventory and _NonInventory are two separate YesNoType values; setting one leaves the
        /// other unchanged.
        /// </summary>
        public YesNoType NonInventory { get; set; }
        public YesNoType _NonInventory { get; set; }
        public long SalesOrderID { get; set; }
        public long WarehouseID { get; set; }
        public decimal _UOMConvQty { get; set; }
        public long _BinLocationID { get; set; }
        public long _OrigProductID { get; set; }
        public long ProductUOMID { get; set; }
        public double UnitCost { get; set; }
        public long ExciseID { get; set; }
        public double ExciseUnit { get; set; }
        public double ExciseRate { get; set; }
        public double TaxRate { get; set; }
        public double SOHQuantity { get; set; }
        public double DiscPercentage { get; set; }
        public decimal UnitPriceInclTax { get; set; }
        public YesNoType ManualPrice { get; set; }
        public YesNoType CataloguePrice { get; set; }
        public YesNoType ManualCost { get; set; }
        public long _OrigProductUOMID { get; set; }
        public string Tint { get; set; } = "";
        public long ConsignmentID { get; set; }
        public string ExternalConsignmentReference { get; set; } = "";
        public decimal UnitPriceDiscPerc { get; set; }
        public decimal SystemPrice { get; set; }
        public YesNoType KiloPriced { get; set; }
        public YesNoType TotalWeightEntered { get; set; }
        public decimal TotalWeight { get; set; }
        public decimal _OrigUnitPrice { get; set; }
        public double _OrigDiscPercentage { get; set; }
        /// <summary>
        /// A plain bool that defaults to false, unlike the YesNoType flags on this line.
        /// </summary>
        public bool _IsDeleted { get; set; }
        public long PromotionPriceID { get; set; }
        public long LineTypeID { get; set; }
        public YesNoType LineCompleted { get; set; }
        public long OrigSalesOrderLineID { get; set; }
        public long _ProductGroupID { get; set; }
        public long _ParamUOMID { get; set; }
        public long _TraceabilityID { get; set; }
        /// <summary>
        /// Separate from _ProductDesc above; the two strings are not linked and both start empty.
        /// </summary>
        public string ProductDesc { get; set; } = "";
        public decimal LocalUnitPrice { get; set; }
        public double LocalLineExtension { get; set; }
        public long InvoiceLineID { get; set; }
        public long ConsolidPickingSlipID { get; set; }
        public double OnCostFreight { get; set; }
        public decimal TotalVolume { get; set; }
        public long PricingEffectiveID { get; set; }
        public double _OrigQtyShipped { get; set; }
        public YesNoType _OrigManualPrice { get; set; }
        public string _TaxCode { get; set; } = "";
        public long _ProdWHBatchBinID { get; set; }
        public long _OrigLineID { get; set; }
        public decimal _ProductVolume { get; set; }
        public decimal _ProductWeight { get; set; }
    }
}
