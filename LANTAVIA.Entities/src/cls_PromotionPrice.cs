/*
 * Maps a promotion price header and its child rows for cls_Sync. The header holds the scope
 * (customer, creditor, product, warehouse), the deal terms and an alternative supply item. Each
 * child class links back through PromotionPriceID. The header keeps lists of the children and some
 * underscore working members, and all of them are marked Sync = false.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Header row; its child collections are filled separately, because they are not part of its
    /// synced fields.
    /// </summary>
    [cls_Sync.Table("PromotionPrice", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PromotionPrice : cls_Sync
    {
        #region Properties

        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        /// <summary>
        /// Code has no initializer and stays null until set, whereas Description starts as an empty
        /// string.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public string Code { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string Description { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public DateTime EffectiveDate { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime EndDate { get; set; }

        /// <summary>
        /// New instances start active.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;

        /// <summary>
        /// EnteredByID and LastUpdatedByID are the only user lookups here with IgnoreValidation
        /// set.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User", IgnoreValidation = true)]
        public long EnteredByID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime EnteredDate { get; set; }

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User", IgnoreValidation = true)]
        public long LastUpdatedByID { get; set; }

        /// <summary>
        /// Single-value customer filters; the Customers and CustExclusions lists below hold further
        /// customer rows.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "Param.CUSTOMER_GROUP")]
        public long CustomerGroupID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]
        public long CustomerID { get; set; }

        /// <summary>
        /// Creditor filters mirror the customer pair above, with a GUID lookup only on the single
        /// creditor.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Creditor", GUIDLookup = true, GUIDLookupTable = "Creditor")]
        public long CreditorID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.CREDITOR_GROUP")]
        public long CreditorGroupID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public ePromotionPriceType PriceType { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long ProductID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.PRODUCT_GROUP")]
        public long ProductGroupID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ProductStyle", GUIDLookup = true, GUIDLookupTable = "ProductStyle")]
        public long ProductStyleID { get; set; }

        /// <summary>
        /// Qty is double here, while the child product rows use decimal for Quantity and
        /// Multiplier.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public double Qty { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.UNIT_OF_MEASURE")]
        public long UOMID { get; set; }

        /// <summary>
        /// LimitRepeatFlag is an int rather than a YesNoType like the other flags.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public int LimitRepeatFlag { get; set; }

        [cls_Sync.Field(Sync = true)]
        public int MaxRepeats { get; set; }

        /// <summary>
        /// WarehouseID is the only header field with a filter setting: FilterName WarehouseId with
        /// FilterIncludeUnlinked on.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse", FilterName = "WarehouseId", FilterIncludeUnlinked = true)]
        public long WarehouseID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.PROMOTION_TYPE")]
        public long PromotionTypeID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double FreeQty { get; set; }

        /// <summary>
        /// Discount is paired with IsPercentageDiscount, which has no initializer and so starts at
        /// the enum's default, unlike SupplyAltDiscountPercFlag, which starts as Yes.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public double Discount { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType IsPercentageDiscount { get; set; }

        /// <summary>
        /// The SupplyAlt members mirror the product, group, style and unit fields with their own
        /// price, discount, percentage flag and quantity.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long SupplyAltProductID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.PRODUCT_GROUP")]
        public long SupplyAltProdGroupID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ProductStyle", GUIDLookup = true, GUIDLookupTable = "ProductStyle")]
        public long SupplyAltProductStyleID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.UNIT_OF_MEASURE")]
        public long SupplyAltUOMID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double SupplyAltPrice { get; set; }

        [cls_Sync.Field(Sync = true)]
        public double SupplyAltDiscount { get; set; }

        /// <summary>
        /// Defaults to Yes on a new instance.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType SupplyAltDiscountPercFlag { get; set; } = YesNoType.Yes;

        [cls_Sync.Field(Sync = true)]
        public double SupplyAltQty { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType SupplierInitiatedFlag { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Creditor", GUIDLookup = true, GUIDLookupTable = "Creditor")]
        public long SupplierID { get; set; }

        /// <summary>
        /// SupplierCreditClaimID has a GUID lookup to FMS_CreditorInvoice but is marked Sync =
        /// false, unlike the other header keys.
        /// </summary>
        [cls_Sync.Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_FMS_CreditorInvoice", GUIDLookup = true, GUIDLookupTable = "FMS_CreditorInvoice")]
        public long SupplierCreditClaimID { get; set; }

        /// <summary>
        /// The Multiple flags and AllProductsFlag are synced YesNoType values; the lists below are
        /// not synced.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType MultipleProductsFlag { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType MultipleCustomersFlag { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType MultipleAltProductsFlag { get; set; }

        [cls_Sync.Field(Sync = true)]
        public YesNoType AllProductsFlag { get; set; }

        /// <summary>
        /// Each child list starts empty, so on a new instance they are never null.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public List<cls_PromotionPriceCustomer> Customers { get; set; } = new List<cls_PromotionPriceCustomer>();

        [cls_Sync.Field(Sync = false)]
        public List<cls_PromotionPriceCustExclusion> CustExclusions { get; set; } = new List<cls_PromotionPriceCustExclusion>();

        [cls_Sync.Field(Sync = false)]
        public List<cls_PromotionPriceProduct> Products { get; set; } = new List<cls_PromotionPriceProduct>();
        
        [cls_Sync.Field(Sync = false)]
        public List<cls_PromotionPriceAltProduct> AltProducts { get; set; } = new List<cls_PromotionPriceAltProduct>();
        
        /// <summary>
        /// The underscore members are decimal or bool and are not synced, while the synced amounts
        /// above are double.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public decimal _TotalDiscount { get; set; }
        
        [cls_Sync.Field(Sync = false)]
        public decimal _TotalTax { get; set; }
        
        [cls_Sync.Field(Sync = false)]
        public bool _IsValid { get; set; }
        
        [cls_Sync.Field(Sync = false)]
        public bool _SufficientQty { get; set; }
        
        #endregion
    }


    /// <summary>
    /// Alternative-product child row: product, group, unit and style for one promotion.
    /// </summary>
    [cls_Sync.Table("PromotionPriceAltProduct", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PromotionPriceAltProduct : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "cls_PromotionPrice", GUIDLookup = true, GUIDLookupTable = "PromotionPrice")]
        public long PromotionPriceID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long ProductID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.PRODUCT_GROUP")]
        public long ProductGroupID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.UNIT_OF_MEASURE")]
        public long UOMID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ProductStyle", GUIDLookup = true, GUIDLookupTable = "ProductStyle")]
        public long ProductStyleID { get; set; }

    }


    /// <summary>
    /// Has the same shape as cls_PromotionPriceCustomer; DeliveryRunID is marked Sync = false in
    /// both.
    /// </summary>
    [cls_Sync.Table("PromotionPriceCustExclusion", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PromotionPriceCustExclusion : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "cls_PromotionPrice", GUIDLookup = true, GUIDLookupTable = "PromotionPrice")]
        public long PromotionPriceID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]
        public long CustomerID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.CUSTOMER_GROUP")]
        public long CustomerGroupID { get; set; }

        [cls_Sync.Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_DeliveryRun", GUIDLookup = true, GUIDLookupTable = "DeliveryRun")]
        public long DeliveryRunID { get; set; }

    }


    /// <summary>
    /// Customer child row naming a customer or customer group for one promotion.
    /// </summary>
    [cls_Sync.Table("PromotionPriceCustomer", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PromotionPriceCustomer : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "cls_PromotionPrice", GUIDLookup = true, GUIDLookupTable = "PromotionPrice")]
        public long PromotionPriceID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]
        public long CustomerID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.CUSTOMER_GROUP")]
        public long CustomerGroupID { get; set; }

        [cls_Sync.Field(Sync = false, DependantClass = "LANTAVIA.Entities.cls_DeliveryRun", GUIDLookup = true, GUIDLookupTable = "DeliveryRun")]
        public long DeliveryRunID { get; set; }


    }


    /// <summary>
    /// Product child row; it adds Multiplier, MinOrderDays and Quantity to the product keys.
    /// </summary>
    [cls_Sync.Table("PromotionPriceProduct", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_PromotionPriceProduct : cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "cls_PromotionPrice", GUIDLookup = true, GUIDLookupTable = "PromotionPrice")]
        public long PromotionPriceID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long ProductID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.PRODUCT_GROUP")]
        public long ProductGroupID { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "Param.UNIT_OF_MEASURE")]
        public long UOMID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public decimal Multiplier { get; set; }

        [cls_Sync.Field(Sync = true)]
        public int MinOrderDays { get; set; }

        [cls_Sync.Field(Sync = true)]
        public decimal Quantity { get; set; }

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_ProductStyle", GUIDLookup = true, GUIDLookupTable = "ProductStyle")]
        public long ProductStyleID { get; set; }

    }
}
