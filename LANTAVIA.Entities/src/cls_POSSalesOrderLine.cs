/*
 * Represents one line of a POS sales order: product, quantities, prices, tax, discount, batch
 * details and display and statistics flags. Properties marked Bindable raise PropertyChanged with
 * their own name when set. The plain auto-properties raise nothing. Setting QtyOrdered or
 * QtyShipped also stores that quantity multiplied by UOMConvQty in SOHQtyOrdered or SOHQtyShipped.
 * UOMConvQty therefore has to be set before the quantities, because a later change to it does not
 * recompute the stored products. SOHQty reports the larger of the two converted quantities.
 */
namespace LANTAVIA.Entities
{
    using LANTAVIA.Enums;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Runtime.ExceptionServices;

    public class cls_POSSalesOrderLine : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        #region Properties
        public long ParamUOMID { get; set; }
        public long _ProductGroupID { get; set; }
        public long _ProductStyleID { get; set; }
        public string _ProductCode { get; set; }
        public YesNoType _NonInventory { get; set; }
        public long ProductUOMID { get; set; }


        [Bindable(true)]
        public long ID { get { return _lID; } set { _lID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ID")); } }
        [Bindable(true)]
        public long SalesOrderID { get { return _lSalesOrderID; } set { _lSalesOrderID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("SalesOrderID")); } }
        [Bindable(true)]
        public string LineNumber { get { return _sLineNumber; } set { _sLineNumber = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LineNumber")); } }
        [Bindable(true)]
        public long ProductID { get { return _lProductID; } set { _lProductID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ProductID")); } }
        [Bindable(true)]
        public string ProductDesc { get { return _sProductDesc; } set { _sProductDesc = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ProductDesc")); } }
        [Bindable(true)]
        public double QtyOrdered { get { return _dblQtyOrdered; } set { _dblQtyOrdered = value; SOHQtyOrdered = _dblQtyOrdered * UOMConvQty; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("QtyOrdered")); } }
        public long SalesUOMID { get; set; }
        public long PrincipalID { get; set; }
        /// <summary>
        /// Multiplier used by both quantity setters. It defaults to 0 until assigned.
        /// </summary>
        public double UOMConvQty { get; set; }
        public double SOHQtyOrdered { get; set; }
        public double SOHQtyShipped { get; set; }
        /// <summary>
        /// Unit prices, tax, line totals and discount values are stored exactly as given. Setting
        /// one never recalculates another in this class, so callers must keep them consistent.
        /// </summary>
        [Bindable(true)]
        public decimal UnitPrice { get { return _decUnitPrice; } set { _decUnitPrice = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("UnitPrice")); } }
        [Bindable(true)]
        public decimal UnitPriceInclTax { get { return _decUnitPriceInclTax; } set { _decUnitPriceInclTax = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("UnitPriceInclTax")); } }
        public long TaxID { get; set; }
        public double TaxRate { get; set; }
        [Bindable(true)]
        public double Tax { get { return _dblTax; } set { _dblTax = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Tax")); } }
        [Bindable(true)]
        public double LineTotal { get { return _dblLineTotal; } set { _dblLineTotal = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LineTotal")); } }
        [Bindable(true)]
        public double LineExtension { get { return _dblLineExtension; } set { _dblLineExtension = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LineExtension")); } }
        [Bindable(true)]
        public double DiscPercentage { get { return _dblDiscPercentage; } set { _dblDiscPercentage = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscPercentage")); } }
        [Bindable(true)]
        public double DiscountAmount { get { return _dblDiscountAmount; } set { _dblDiscountAmount = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscountAmount")); } }
        public DateTime DespatchDate { get; set; }
        public long WarehouseID { get; set; }
        /// <summary>
        /// Not bindable and raises no event. Like QtyOrdered, it derives SOHQtyShipped from the
        /// current UOMConvQty, so shipping 2 at factor 12 stores 24.
        /// </summary>
        public double QtyShipped { get { return _dblQtyShipped; } set { _dblQtyShipped = value; SOHQtyShipped = _dblQtyShipped * UOMConvQty; } }
        public long PromotionPriceID { get; set; }
        /// <summary>
        /// Takes the greater of the ordered and shipped converted quantities. For example, 36
        /// ordered and 24 shipped gives 36, while 40 shipped gives 40.
        /// </summary>
        public double SOHQty { get { return Math.Max(SOHQtyOrdered, SOHQtyShipped); } }
        public string Comment { get; set; }
        /// <summary>
        /// Starts as an empty list, so callers can add batch lines without creating the list first.
        /// </summary>
        public List<cls_SalesOrderBatchDetail> BatchDetailLines { get; set; } = new List<cls_SalesOrderBatchDetail>();
        public YesNoType CataloguePrice { get; set; }
        public YesNoType ManualPrice { get; set; }
        public YesNoType HideOnReceipt { get; set; }
        public YesNoType ExcludeFromSalesStats { get; set; }
        #endregion

        #region Local variables
        private long _lID;
        private long _lSalesOrderID;
        private string _sLineNumber;
        private long _lProductID;
        private string _sProductDesc;
        private double _dblQtyOrdered;
        private decimal _decUnitPrice;
        private decimal _decUnitPriceInclTax;
        private double _dblTax;
        private double _dblLineTotal;
        private double _dblLineExtension;
        private double _dblDiscPercentage;
        private double _dblDiscountAmount;
        private double _dblQtyShipped;
        #endregion
    }
}
