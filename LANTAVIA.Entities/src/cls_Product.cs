/*
 * Holds one product record as a flat set of public members, each tagged with a cls_Sync.Field
 * attribute. The attribute's Sync flag and lookup settings describe how each member relates to the
 * Product table and to the tables it references. Members flagged Sync = true carry the stored
 * record. The underscore-prefixed and collection members are flagged Sync = false and hold
 * companion codes, descriptions, working flags and child lists. The constructor fills three of the
 * four child arrays with empty arrays, and Clone gives a copy its own arrays and its own bin-class
 * and locked-product lists. Three small classes at the end hold allergen keys and custom-field
 * values.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// The Table attribute names the Product table and sets IsSync, with SyncType naming cls_Sync,
    /// which is also the base class. The class implements ICloneable through the Clone method
    /// below.
    /// </summary>
    [cls_Sync.Table("Product", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_Product : cls_Sync, System.ICloneable
    {

        /// <summary>
        /// ID is flagged Sync = false. FormulaID, the nine QuSet IDs and CycleCountCategoryID are
        /// flagged the same way, while references to other records carry GUIDLookup settings
        /// instead.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string Code { get; set; } = string.Empty;
        /// <summary>
        /// LongDescription is a public field rather than a property, as is IsPrototypeFlag further
        /// down. Reflection that asks only for properties will not return these two, and ToString
        /// reads this one.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public string LongDescription = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public string ShortDescription { get; set; } = string.Empty;
        /// <summary>
        /// Keys to other entities name both the table to look up (GUIDLookupTable) and the entity
        /// class (DependantClass). Parameter keys below all use GUIDLookupTable = "PARAM" with a
        /// "Param.&lt;group&gt;" DependantClass, so one table serves many groups and the group
        /// string tells them apart.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Principal", GUIDLookup = true, GUIDLookupTable = "WMS_Principal")]
        public long PrincipalID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]
        public long CustomerID { get; set; }
        /// <summary>
        /// ProductGroupID and StorageProdGroupID both point to the Param.PRODUCT_GROUP group. Each
        /// has its own _Code and _Description pair near the end of the class.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_GROUP")]
        public long ProductGroupID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_TYPE")]
        public long ProductTypeID { get; set; }

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PROD_TRACEABILITY")]
        public long TraceabilityID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string Notes { get; set; } = string.Empty;
        /// <summary>
        /// Five unit-of-measure keys here all point to the Param.UNIT_OF_MEASURE group, as does
        /// DGPackTypeUOMID further down. Each has a matching underscore-prefixed code and
        /// description pair in the Sync = false section.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public long SOH_UOMID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public long Purchase_UOMID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public long Storage_UOMID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public long Sales_UOMID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public long Shipping_UOMID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.TAX")]
        public long TaxRateID { get; set; }
        /// <summary>
        /// PackSize and the cost members are double, while ServingSize, MHFMixture and the
        /// temperature members further down are decimal. Arithmetic mixing the two groups needs
        /// explicit conversions.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public double PackSize { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double CostPrice { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastPurchaseCost { get; set; }
        /// <summary>
        /// Active is the only YesNoType member with an initializer. Every other YesNoType member
        /// starts at default(YesNoType), the value 0, until a caller sets it.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType Active { get; set; } = YesNoType.Yes;
        [cls_Sync.Field(Sync = true)]
        public YesNoType KiloPriced { get; set; }

        [cls_Sync.Field(Sync = true)]
        public int FIFOAlertDays { get; set; }
        /// <summary>
        /// DateTime members have no initializer, so on a new product DateCreated, LastUpdated and
        /// the other date members hold DateTime.MinValue until assigned.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public DateTime DateCreated { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        /// <summary>
        /// The DG-prefixed members start here. DGClassID, DGSubClassID and DGPackGroupID are
        /// parameter lookups, whereas DGUNIDNumberID is a plain long with no lookup settings,
        /// stored beside its text form DGUNIDNumber.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.DG_CLASS")]
        public long DGClassID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.DG_SUBCLASS")]
        public long DGSubClassID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string DGUNIDNumber { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public long DGUNIDNumberID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string DGShippingDesc { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public string DGEPGNumber { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.DG_PACKGROUP")]
        public long DGPackGroupID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.UNIT_OF_MEASURE")]
        public long DGPackTypeUOMID { get; set; }
        /// <summary>
        /// ProductImage is flagged Sync = true, while _ProductImage and _ImageHasChanged near the
        /// end are flagged Sync = false. Image is a reference type, so Clone leaves the copy and
        /// the source holding the same Image instance.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public System.Drawing.Image ProductImage { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType NonInventoryItem { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType NonSaleableItem { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType MakeItem { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType BuyItem { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double FlashPoint { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime SDSEffectiveDate { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.DG_PROTECTION")]
        public long ProtectionID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double SpecificGravity { get; set; }


        [cls_Sync.Field(Sync = true)]
        public string Hazchem { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public string IMDGCodePageNo { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public string PoisonSchedule { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public string ContainerType { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.EXCISE_DUTY")]
        public long ExciseDutyID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastCostDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastPurchaseDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastLabourCost { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastOverheadCost { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastMaterialCost { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastExternalProcCost { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastPackagingCost { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastProductionDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double LastLandedCost { get; set; }
        /// <summary>
        /// FormulaID is flagged Sync = false even though the cost and production members around it
        /// are flagged Sync = true.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long FormulaID { get; set; }
        /// <summary>
        /// AlwaysPackaged is typed long, not YesNoType like the neighbouring yes/no members, so it
        /// can hold any numeric value.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public long AlwaysPackaged { get; set; }
        /// <summary>
        /// IsPrototypeFlag is a public field, not a property; _PrevPrototypeFlag and
        /// _UpdateFormulaPrototypeFlag near the end sit beside it by name. Nothing in this class
        /// copies values between them.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public YesNoType IsPrototypeFlag;
        [cls_Sync.Field(Sync = true)]
        public int ShelfLifeInterval { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.INTERVAL")]
        public long ShelfLifeIntervalID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType MfgDateRequired { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double Wastage { get; set; }
        [cls_Sync.Field(Sync = true)]
        public int RcptTestInterval { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.INTERVAL")]
        public long RcptTestIntervalID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime LastRcptTestDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType COARequired { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType MandQARelease { get; set; }
        /// <summary>
        /// The nine QuSet IDs from here to BatchIssueQuSetID are all flagged Sync = false and carry
        /// no lookup settings.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long ReceiptQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long CompletionQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long DespatchQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long BatchStartQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long BatchFinishQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long BatchIntervalQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long ShiftStartQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long ShiftFinishQuSetID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long BatchIssueQuSetID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType NoMixedPackages { get; set; }
        [cls_Sync.Field(Sync = true)]
        public int QATestInterval { get; set; }
        /// <summary>
        /// PurchaserID, PurchasingOfficerID, CreatedByID and UpdatedByID all reference the User
        /// table through cls_User.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long PurchaserID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public long CostMethodID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string MFGProgrammingCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PACKAGE_NUM_PREFIX")]
        public long PackagePrefixID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public decimal ServingSize { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string WEBBodyText { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRINTING_DATE_FORMATS")]
        public long PosRelDateFormatID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_GROUP")]
        public long StorageProdGroupID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long PurchasingOfficerID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PURCHASE_METHOD")]
        public long PurchasingMethodID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.REPLENISHMENT_METHOD")]
        public long ReplenishMethodID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType SundryItem { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long CreatedByID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]
        public long UpdatedByID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public long FileMakerExternalID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_LINE")]
        public long ProductLineID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SERIES")]
        public long ProductSeriesID { get; set; }
        /// <summary>
        /// Four scan-type keys share the Param.PRODUCT_SCAN_TYPE group. Each key is set on its own,
        /// so inward, outward, stocktake and movement can point to different entries of the same
        /// group.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SCAN_TYPE")]
        public long InwardScanTypeID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SCAN_TYPE")]
        public long OutwardScanTypeID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SCAN_TYPE")]
        public long StocktakeScanTypeID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SCAN_TYPE")]
        public long MovementScanTypeID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public int FreeStorageDays { get; set; }
        [cls_Sync.Field(Sync = true)]
        public int SerialBatchLength { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.SALES_ORDER_TYPE")]
        public long DefaultSalesOrderTypeID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SALES_GROUP")]
        public long ProductSalesGroupID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_FINANCE_GROUP")]
        public long ProductFinanceGroupID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType PriorityReleaseFlag { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType IsKitProduct { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType IsKitAssembledPrePick { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long CycleCountCategoryID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double AcceptableCountVariance { get; set; }
        /// <summary>
        /// WMSProductID references the Product table and cls_Product itself, so a product can point
        /// to another product row. Nothing in this class stops it from holding the product's own
        /// ID.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Product", GUIDLookup = true, GUIDLookupTable = "Product")]
        public long WMSProductID { get; set; }
        /// <summary>
        /// Three colour object keys share the Param.PRODUCT_COLOUR_OBJECT group and are independent
        /// of ProductColourID, which uses Param.PRODUCT_COLOUR.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_COLOUR_OBJECT")]
        public long ProductColourObjectID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_COLOUR_OBJECT")]
        public long ProductColourObjectID2 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_COLOUR_OBJECT")]
        public long ProductColourObjectID3 { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_MATERIAL")]
        public long ProductMaterialID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_COLOUR")]
        public long ProductColourID { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_STATS_GROUP")]
        public long ProductStatsGroupID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType IsAccessoryKit { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string SalesNotes { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PRODUCT_SIZE")]
        public long ProductSizeID { get; set; }
        /// <summary>
        /// ProductStyleID looks up the ProductStyle table through cls_ProductStyle rather than a
        /// PARAM group.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "ProductStyle", DependantClass = "LANTAVIA.Entities.cls_ProductStyle")]
        public long ProductStyleID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_WMS_Department", GUIDLookup = true, GUIDLookupTable = "WMS_Department")]
        public long DepartmentID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType useMFGProductGrainOrientation { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double WeightTowball { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double WeightTare { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double WeightLoading { get; set; }
        [cls_Sync.Field(Sync = true)]
        public YesNoType IncludeSlipSheet { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double Capacity { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string SalesDescription { get; set; } = string.Empty;
        /// <summary>
        /// CombustibleID is a plain long with no lookup settings, unlike most ID members.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public long CombustibleID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public string KitDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = true)]
        public DateTime SDSExpiryDate { get; set; }
        [cls_Sync.Field(Sync = true)]
        public decimal MHFMixture { get; set; }
        /// <summary>
        /// SecuritySensitiveFlag is an int rather than a YesNoType, so it is not limited to the
        /// enum's values.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public int SecuritySensitiveFlag { get; set; }
        /// <summary>
        /// TemperatureControlMin and TemperatureControlMax are separate decimals. This class places
        /// no ordering rule between them, and both start at 0.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public decimal TemperatureControlMin { get; set; }
        [cls_Sync.Field(Sync = true)]
        public decimal TemperatureControlMax { get; set; }
        [cls_Sync.Field(Sync = true)]
        public decimal SADTMaxTemp { get; set; }
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.PALLET_TYPE")]
        public long PallettypeID { get; set; }
        /// <summary>
        /// From here on every member is flagged Sync = false. Most underscore-prefixed ones hold
        /// code or description text for a key above, such as _ProductGroupCode beside
        /// ProductGroupID. _TaxRate is held as a string, not a number.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public YesNoType _PrincipalUseCycleCount { get; set; }
        [cls_Sync.Field(Sync = false)]
        public decimal _ExciseRate { get; set; }
        [cls_Sync.Field(Sync = false)]
        public long _ExciseUOMID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public string _ProductGroupCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _ProductGroupDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _StorageProductGroupCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _StorageProductGroupDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _ProductTypeCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _ProductTypeDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _PrincipalCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _PrincipalDescription { get; set; } = string.Empty;
        /// <summary>
        /// _ImageHasChanged defaults to false, and nothing in this class sets it. It changes only
        /// when a caller assigns it.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public bool _ImageHasChanged { get; set; }
        [cls_Sync.Field(Sync = false)]
        public string _DGClassCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGClassDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGSubClassCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGSubClassDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGPackGroupCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGPackGroupDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGPackTypeUOMCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _DGPackTypeUOMDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _SOH_UOM_Code { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _SOH_UOM_Description { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Purchase_UOM_Code { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Purchase_UOM_Description { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Storage_UOM_Code { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Storage_UOM_Description { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Sales_UOM_Code { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Sales_UOM_Description { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Shipping_UOM_Code { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _Shipping_UOM_Description { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _TaxRateCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _TaxRateDescription { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _TaxRate { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public string _ExciseCode { get; set; } = string.Empty;
        [cls_Sync.Field(Sync = false)]
        public Image _ProductImage { get; set; }
        /// <summary>
        /// UpdateProductCost, CustomFields and the lists below are created at construction, so they
        /// are never null on a new product. Clone rebuilds only ProductBinClass and LockedProducts,
        /// so a copy shares every other one of these instances with its source.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public cls_UpdateProductCost UpdateProductCost { get; set; } = new cls_UpdateProductCost();
        /// <summary>
        /// ProductBinClass and LockedProducts are the two lists Clone replaces with new lists.
        /// Assigning null to either makes Clone throw when it loops over it.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public List<cls_ProductBinClass> ProductBinClass { get; set; } = new List<cls_ProductBinClass>();
        [cls_Sync.Field(Sync = false)]
        public List<cls_LockedProducts> LockedProducts { get; set; } = new List<cls_LockedProducts>();
        [cls_Sync.Field(Sync = false)]
        public YesNoType _PrevPrototypeFlag { get; set; }
        [cls_Sync.Field(Sync = false)]
        public bool _UpdateFormulaPrototypeFlag { get; set; }
        /// <summary>
        /// _OrigTraceabilityID is not assigned anywhere in this class. It holds whatever a caller
        /// stores, independent of TraceabilityID.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long _OrigTraceabilityID { get; set; }
        [cls_Sync.Field(Sync = false)]
        public bool _IsProductStyle { get; set; }
        /// <summary>
        /// _ProductStyleCodeFormat and _ProductStyleDescriptionFormat have no initializer. Unlike
        /// the other strings here, they start as null, not string.Empty.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public string _ProductStyleCodeFormat { get; set; }
        [cls_Sync.Field(Sync = false)]
        public string _ProductStyleDescriptionFormat { get; set; }
        [cls_Sync.Field(Sync = false)]
        public List<cls_ProductStyleLine> ProductStyleLines { get; set; } = new List<cls_ProductStyleLine>();
        [cls_Sync.Field(Sync = false)]
        public bool _TargetOrConversionChanged { get; set; }
        [cls_Sync.Field(Sync = false)]
        public cls_ProductCustomFields CustomFields { get; set; } = new cls_ProductCustomFields();
        [cls_Sync.Field(Sync = false)]
        public List<cls_ProductAllergen> Allergens { get; set; } = new List<cls_ProductAllergen>();
        [cls_Sync.Field(Sync = false)]
        public List<cls_ProductPoisonSchedule> PoisonSchedules { get; set; } = new List<cls_ProductPoisonSchedule>();
        /// <summary>
        /// The constructor gives AlternateProducts, AlternateUnitOfMeasures and ReportingGroups
        /// empty arrays. KitProducts and ProductDescription are left null on a new product, which
        /// is why Clone checks KitProducts for null.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public cls_ProdAltProd[] AlternateProducts { get; set; }
        [cls_Sync.Field(Sync = false)]
        public cls_ProdKitProd[] KitProducts { get; set; }
        [cls_Sync.Field(Sync = false)]
        public cls_ProdAltUOM[] AlternateUnitOfMeasures { get; set; }
        [cls_Sync.Field(Sync = false)]
        public cls_ProdReportGroup[] ReportingGroups { get; set; }
        [cls_Sync.Field(Sync = false)]
        public cls_ProductDescription ProductDescription { get; set; }
        [cls_Sync.Field(Sync = false)]
        public List<cls_ProductHasNo> HasNoList { get; set; } = new List<cls_ProductHasNo>();



        /// <summary>
        /// Replaces the null defaults of three arrays with zero-length arrays, so code can read
        /// Length or loop over them without a null check. KitProducts stays null until a caller
        /// assigns it.
        /// </summary>
        public cls_Product()
        {
            AlternateProducts = new cls_ProdAltProd[0];
            AlternateUnitOfMeasures = new cls_ProdAltUOM[0];
            ReportingGroups = new cls_ProdReportGroup[0];
        }
        /// <summary>
        /// Returns a copy whose value-type members are independent and whose reference members are
        /// shared, except for the four arrays and two lists rebuilt below. The return type is
        /// object, as ICloneable requires, so callers cast the result back to cls_Product.
        /// </summary>
        public object Clone()
        {
            // MemberwiseClone copies every field as it stands. IDs, numbers, dates and YesNoType
            // flags become independent copies. Strings, the Image, child objects, lists and arrays
            // still point to the source's instances until replaced below.
            cls_Product c = (cls_Product)this.MemberwiseClone();

            // Array.Clone makes a new array of the same length holding the same elements. Adding
            // or replacing entries in one product's array leaves the other alone, but if the
            // element type is a class, both products still reference the same element objects. A
            // null array stays null in the copy.
            if (c.AlternateProducts != null)
                c.AlternateProducts = (cls_ProdAltProd[])c.AlternateProducts.Clone();

            // KitProducts is null on any product whose caller never assigned it, because the
            // constructor leaves it unset; the check keeps the copy null in that case.
            if (c.KitProducts != null)
                c.KitProducts = (cls_ProdKitProd[])c.KitProducts.Clone();

            if (c.AlternateUnitOfMeasures != null)
                c.AlternateUnitOfMeasures = (cls_ProdAltUOM[])c.AlternateUnitOfMeasures.Clone();

            if (c.ReportingGroups != null)
                c.ReportingGroups = (cls_ProdReportGroup[])c.ReportingGroups.Clone();

            // The copy gets a fresh list, and the loop then adds the source's entries in the same
            // order. Replacing c's list first does not affect the loop, because the loop reads the
            // source's own ProductBinClass. The entries themselves are the same objects in both
            // lists.
            c.ProductBinClass = new List<cls_ProductBinClass>();

            foreach (cls_ProductBinClass bcProdBinClass in ProductBinClass)
            {
                c.ProductBinClass.Add(bcProdBinClass);
            }
            // LockedProducts is rebuilt the same way. If the source has 3 entries, the copy gets a
            // new list of those 3. Adding a fourth to the copy leaves the source with 3, although
            // editing one of the shared entries shows in both.
            c.LockedProducts = new List<cls_LockedProducts>();

            foreach (cls_LockedProducts bcLockProds in LockedProducts)
            {
                c.LockedProducts.Add(bcLockProds);
            }

            // Members not handled above, such as Allergens, CustomFields, ProductStyleLines,
            // HasNoList and UpdateProductCost, are still the same instances in both products when
            // the copy is returned.
            return c;
        }

        /// <summary>
        /// Joins Code and LongDescription with a space, hyphen and space. For example, Code "P100"
        /// and LongDescription "Blue paint" give "P100 - Blue paint". String concatenation treats
        /// null as empty, so a null LongDescription gives "P100 - ".
        /// </summary>
        public override string ToString()
        {
            return Code + " - " + LongDescription;
        }
    }
    /// <summary>
    /// Holds three long keys: ID, ProductID and AllergenID. cls_Product keeps a list of these in
    /// Allergens, which starts empty.
    /// </summary>
    public class cls_ProductAllergen
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long AllergenID { get; set; }

        public cls_ProductAllergen() { }

        /// <summary>
        /// Sets only AllergenID. ID and ProductID stay 0 until assigned, so an entry built this way
        /// carries no product key yet.
        /// </summary>
        public cls_ProductAllergen(long lAllergenID)
        {
            AllergenID = lAllergenID;
        }
    }
    /// <summary>
    /// Pairs a numeric CustomFieldNo with its text value. CustomField starts as an empty string, so
    /// it reads as null only if a caller assigns null.
    /// </summary>
    public class cls_ProductCustomField
    {
        public long CustomFieldNo { get; set; }
        public string CustomField { get; set; } = "";
        public cls_ProductCustomField() { }
    }
    /// <summary>
    /// Groups custom field values under ID and ProductID. cls_Product creates one of these in its
    /// CustomFields member and Clone shares it with the copy.
    /// </summary>
    public class cls_ProductCustomFields
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        /// <summary>
        /// CustomFieldValues starts as an empty list. Nothing here stops two entries from sharing
        /// the same CustomFieldNo, and entries keep the order in which they are added.
        /// </summary>
        public List<cls_ProductCustomField> CustomFieldValues { get; set; } = new List<cls_ProductCustomField>();

        public cls_ProductCustomFields() { }

    }
}
