/*
 * Defines a stock reorder run or template. It holds the supplier, warehouse, principal, product,
 * department and style filters, plus options for zero reorders, replenishing to the maximum,
 * allocating over the maximum and the shipping UOM. It also carries its lines, its warehouses and
 * its linked documents, and _Multiple flags sit beside the Warehouses and MultipleDocuments lists.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;
#pragma warning disable CS8632

namespace LANTAVIA.Entities
{
    public class cls_StockReOrder
    {
        public long ID { get; set; }
        public string StockReOrderNo { get; set; } = "";
        public long SupplierID { get; set; }
        public long WarehouseID { get; set; }
        public long PrincipalID { get; set; }
        public long UserID { get; set; }
        public DateTime LastUpdated { get; set; }

        public long ProductID { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductTypeID { get; set; }
        public long ReportGroupID { get; set; }

        public long ServiceJobID { get; set; }
        public long DepartmentID { get; set; }
        public YesNoType IncludeChildDepartmentsFlag { get; set; }
        public long ProductStyleID { get; set; }
        /// <summary>
        /// Active and ActiveStockOnly default to Yes; the other flags start at the enum's default
        /// value.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public YesNoType IsReplenishFlag { get; set; }
        public YesNoType ActiveStockOnly { get; set; } = YesNoType.Yes;
        public long SourceWarehouseID { get; set; }
        public YesNoType IncludeOnlySourceAvailQty { get; set; }
        public long PurchaseOrderID { get; set; }
        public string Description { get; set; } = "";
        public YesNoType IsTemplate { get; set; }
        public long TemplateID { get; set; }

        public DateTime DateEntered { get; set; }
        public long EnteredByID { get; set; }
        public long StatusID { get; set; }
        public DateTime DateGenerated { get; set; }

        public YesNoType IncludeZeroReOrder { get; set; }
        public YesNoType ReplenishToMax { get; set; }
        public YesNoType AllocateOverMax { get; set; }
        public YesNoType UseShippingUOMFlag { get; set; }

        public List<cls_StockReOrderWarehouse> Warehouses { get; set; } = new List<cls_StockReOrderWarehouse>();
        /// <summary>
        /// Unlike the two lists, the lines array has no initialiser; the constructor sets it to an
        /// empty array, so it is non-null after construction.
        /// </summary>
        public cls_StockReOrderLine[] StockReOrderLines { get; set; }
        public List<cls_StockReOrderDocuments> MultipleDocuments { get; set; } = new List<cls_StockReOrderDocuments>();
        public bool _MultipleWarehouses { get; set; }
        public bool _MultipleProducts { get; set; }
        public bool _MultipleSuppliers { get; set; }
        public bool _MultipleDepartments { get; set; }
        public cls_StockReOrder()
        {
            StockReOrderLines = Array.Empty<cls_StockReOrderLine>();
        }
    }
}
