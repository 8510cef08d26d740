-- LANTAVIA: the tables the program reads and writes, in plain T-SQL (names and types as the code's SQL
-- and entity classes use them), two scalar functions, and the seed rows a new database needs to
-- start (language 1 and its formats, the first administrator, the Yes/No and record lock
-- parameters, the grid configurations of the screens).
-- On SQL Server run it in a new database; runs here build <catalog>.sqlite from it through the
-- SQL Server stand-in (stubs/SqlServerStandIn).

SET NOCOUNT ON
GO

-- ---------------------------------------------------------------- Languages, messages, parameters

CREATE TABLE [Language] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(10) NOT NULL,
    [Description] nvarchar(100) NOT NULL,
    [CultureInfoName] nvarchar(20) NOT NULL,
    [RTL] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FormatType] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(50) NOT NULL
)
GO

CREATE TABLE [Format] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormatTypeID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [FormatString] nvarchar(100) NULL
)
GO

CREATE TABLE [SysMessage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NOT NULL,
    [Description] nvarchar(max) NULL
)
GO

CREATE TABLE [SysMessage_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SysMessageID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Description] nvarchar(max) NULL
)
GO

CREATE TABLE [Param] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Param] nvarchar(100) NOT NULL,
    [Code] nvarchar(100) NULL,
    [Description] nvarchar(255) NULL,
    [NumField1] decimal(18,6) NULL, [NumField2] decimal(18,6) NULL, [NumField3] decimal(18,6) NULL,
    [NumField4] decimal(18,6) NULL, [NumField5] decimal(18,6) NULL, [NumField6] decimal(18,6) NULL,
    [NumField7] decimal(18,6) NULL, [NumField8] decimal(18,6) NULL, [NumField9] decimal(18,6) NULL,
    [NumField10] decimal(18,6) NULL, [NumField11] decimal(18,6) NULL, [NumField12] decimal(18,6) NULL,
    [NumField13] decimal(18,6) NULL,
    [NumField14] decimal(18,6) NULL, [NumField15] decimal(18,6) NULL, [NumField16] decimal(18,6) NULL,
    [NumField17] decimal(18,6) NULL, [NumField18] decimal(18,6) NULL, [NumField19] decimal(18,6) NULL,
    [NumField20] decimal(18,6) NULL, [NumField21] decimal(18,6) NULL, [NumField22] decimal(18,6) NULL,
    [NumField23] decimal(18,6) NULL, [NumField24] decimal(18,6) NULL, [NumField25] decimal(18,6) NULL,
    [NumField26] decimal(18,6) NULL, [NumField27] decimal(18,6) NULL, [NumField28] decimal(18,6) NULL,
    [NumField29] decimal(18,6) NULL, [NumField30] decimal(18,6) NULL, [NumField31] decimal(18,6) NULL,
    [NumField32] decimal(18,6) NULL, [NumField33] decimal(18,6) NULL, [NumField34] decimal(18,6) NULL,
    [NumField35] decimal(18,6) NULL, [NumField36] decimal(18,6) NULL, [NumField37] decimal(18,6) NULL,
    [FlagField1] int NULL, [FlagField2] int NULL, [FlagField3] int NULL, [FlagField4] int NULL,
    [FlagField5] int NULL, [FlagField6] int NULL, [FlagField7] int NULL, [FlagField8] int NULL,
    [FlagField9] int NULL, [FlagField10] int NULL,
    [TextField1] nvarchar(255) NULL, [TextField2] nvarchar(255) NULL, [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL, [TextField5] nvarchar(255) NULL, [TextField6] nvarchar(255) NULL,
    [TextField7] nvarchar(255) NULL, [TextField8] nvarchar(255) NULL, [TextField9] nvarchar(255) NULL,
    [TextField10] nvarchar(255) NULL, [TextField11] nvarchar(255) NULL, [TextField12] nvarchar(255) NULL,
    [TextField13] nvarchar(255) NULL, [TextField14] nvarchar(255) NULL, [TextField15] nvarchar(255) NULL,
    [TextField16] nvarchar(255) NULL, [TextField17] nvarchar(255) NULL, [TextField18] nvarchar(255) NULL,
    [TextField19] nvarchar(255) NULL, [TextField20] nvarchar(255) NULL, [TextField21] nvarchar(255) NULL,
    [RowBackColour] nvarchar(50) NULL,
    [GUID] uniqueidentifier NULL,
    [UpdateDateTimeOffset] datetimeoffset NULL,
    [DateField1] datetime NULL, [DateField2] datetime NULL, [DateField3] datetime NULL,
    [DateField4] datetime NULL, [DateField5] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [IsModified] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Param_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ParamID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(100) NULL,
    [Description] nvarchar(255) NULL,
    [TextField1] nvarchar(255) NULL
)
GO

CREATE TABLE [SystemInfo] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PasswordsUpdated] int NOT NULL DEFAULT 0,
    [PasswordsHashed] int NOT NULL DEFAULT 0,
    [SyncByID] int NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------- Grids (LANTAVIAGrid)

CREATE TABLE [SQL_Statements] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NOT NULL,
    [SQL_Statement] nvarchar(max) NULL,
    [Order_By] nvarchar(255) NULL,
    [ManualList] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [IncludeSummary] int NOT NULL DEFAULT 0,
    [IsModified] int NOT NULL DEFAULT 0,
    [PreventInstantSearch] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [Title] nvarchar(255) NULL,
    [DontAutoResize] int NOT NULL DEFAULT 0,
    [AllowSavingColumns] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [GridInfo] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(100) NOT NULL,
    [DBFieldName] nvarchar(100) NOT NULL,
    [HeaderText] nvarchar(100) NULL,
    [FieldType] int NOT NULL DEFAULT 0,
    [Format] nvarchar(50) NULL,
    [Position] int NOT NULL DEFAULT 0,
    [ColWidth] int NOT NULL DEFAULT 100,
    [WebColWidth] nvarchar(20) NULL,
    [FixedWidth] int NOT NULL DEFAULT 0,
    [Alignment] int NOT NULL DEFAULT 0,
    [Search_Type] int NOT NULL DEFAULT 0,
    [Search_IsDefault] int NOT NULL DEFAULT 0,
    [Search_Category] int NOT NULL DEFAULT 0,
    [IsWideColumn] int NOT NULL DEFAULT 0,
    [IsReferenceField] int NOT NULL DEFAULT 0,
    [ParameterName] nvarchar(100) NULL,
    [MenuName] nvarchar(100) NULL,
    [IsDisplayingCode] int NOT NULL DEFAULT 0,
    [SummaryType] int NOT NULL DEFAULT 0,
    [URLFormat] nvarchar(255) NULL,
    [URLDataField] nvarchar(100) NULL,
    [ReadonlyFlag] int NOT NULL DEFAULT 0,
    [Target] nvarchar(50) NULL,
    [WebImageHeight] nvarchar(20) NULL,
    [EditorType] int NOT NULL DEFAULT 0,
    [ColumnHeaderImageID] bigint NOT NULL DEFAULT 0,
    [IsAlwaysExport] int NOT NULL DEFAULT 0,
    [WebTooltip] nvarchar(255) NULL,
    [GenerateWhereFieldName] nvarchar(100) NULL
)
GO

CREATE TABLE [GridInfo_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GridInfoID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [HeaderText] nvarchar(100) NULL,
    [ColWidth] int NOT NULL DEFAULT 100
)
GO

-- ---------------------------------------------------------------- Security (BrataTec)

CREATE TABLE [User] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Username] nvarchar(50) NOT NULL,
    [Name] nvarchar(100) NULL,
    [Password] nvarchar(255) NULL,
    [Address] nvarchar(255) NULL,
    [City] nvarchar(100) NULL,
    [State] nvarchar(50) NULL,
    [PostCode] nvarchar(20) NULL,
    [CountryID] bigint NOT NULL DEFAULT 0,
    [Phone1] nvarchar(50) NULL,
    [Phone2] nvarchar(50) NULL,
    [MobilePhone] nvarchar(50) NULL,
    [Fax] nvarchar(50) NULL,
    [Email] nvarchar(255) NULL,
    [Website] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedDateTime] datetime NULL,
    [LastUpdatedDateTime] datetime NULL,
    [DefaultWarehouseID] bigint NOT NULL DEFAULT 0,
    [DefaultBranchID] bigint NOT NULL DEFAULT 0,
    [DefaultDepotID] bigint NOT NULL DEFAULT 0,
    [AuthorisationCode] nvarchar(255) NULL,
    [AuthorisationLevelID] bigint NOT NULL DEFAULT 0,
    [PDAUserFlag] int NOT NULL DEFAULT 0,
    [SecurityLevelID] bigint NOT NULL DEFAULT 0,
    [DefaultLanguageID] bigint NOT NULL DEFAULT 1,
    [DefaultWorkCentreID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [PasswordHash] nvarchar(255) NULL,
    [RestrictWarehouses] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [UserCategory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserName] nvarchar(255) NOT NULL,
    [Category] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [UserWarehouse] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL,
    [WarehouseID] bigint NOT NULL
)
GO

CREATE TABLE [UserGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [ManagerID] bigint NOT NULL DEFAULT 0,
    [IsTouchScreenGroup] int NOT NULL DEFAULT 0,
    [CreatedDateTime] datetime NULL,
    [LastUpdatedDateTime] datetime NULL
)
GO

CREATE TABLE [UserGroup_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserGroupID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [User_UserGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL,
    [UserGroupID] bigint NOT NULL
)
GO

CREATE TABLE [FunctionGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [IsWebGroup] int NOT NULL DEFAULT 0,
    [CreatedDateTime] datetime NULL,
    [LastUpdatedDateTime] datetime NULL
)
GO

CREATE TABLE [FunctionGroup_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FunctionGroupID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [Function] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NOT NULL,
    [Description] nvarchar(255) NULL,
    [SortingPosition] bigint NOT NULL DEFAULT 0,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [Type] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [Function_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FunctionID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [Function_FunctionGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FunctionID] bigint NOT NULL,
    [FunctionGroupID] bigint NOT NULL
)
GO

CREATE TABLE [UserGroup_FunctionGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserGroupID] bigint NOT NULL,
    [FunctionGroupID] bigint NOT NULL
)
GO

-- The web users of a web function group (frmFunctionGroup).
CREATE TABLE [WebUser] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserName] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL,
    [DisplayName] nvarchar(255) NULL,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [HidePricing] int NOT NULL DEFAULT 0,
    [ViewUserOwnConsignment] int NOT NULL DEFAULT 0,
    [ConsignPrefixID] bigint NOT NULL DEFAULT 0,
    [ReadOnlyWMS] int NOT NULL DEFAULT 0,
    [ReadOnlyTMS] int NOT NULL DEFAULT 0,
    [AllowAddressEdit] int NOT NULL DEFAULT 0,
    [FunctionGroupID] bigint NOT NULL DEFAULT 0,
    [FailedLoginAttempts] int NOT NULL DEFAULT 0,
    [ShowOnlyLinkedReceiversFlag] int NOT NULL DEFAULT 0,
    [ShowChildRecords] int NOT NULL DEFAULT 0,
    [ReadOnlyIMS] int NOT NULL DEFAULT 0,
    [LockWarehouse] int NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [PasswordResetRequired] int NOT NULL DEFAULT 0,
    [TwoFactorSecret] nvarchar(255) NULL,
    [TwoFactorEnabled] int NOT NULL DEFAULT 0,
    [ByPassMFA] int NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------- Pricing and preferences (DBStructure)

CREATE TABLE [PricingHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PricingCodeID] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_1] bigint NOT NULL DEFAULT 0,
    [PricingTableID_1] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_2] bigint NOT NULL DEFAULT 0,
    [PricingTableID_2] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_3] bigint NOT NULL DEFAULT 0,
    [PricingTableID_3] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_4] bigint NOT NULL DEFAULT 0,
    [PricingTableID_4] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_5] bigint NOT NULL DEFAULT 0,
    [PricingTableID_5] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_6] bigint NOT NULL DEFAULT 0,
    [PricingTableID_6] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_7] bigint NOT NULL DEFAULT 0,
    [PricingTableID_7] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_8] bigint NOT NULL DEFAULT 0,
    [PricingTableID_8] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_9] bigint NOT NULL DEFAULT 0,
    [PricingTableID_9] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_10] bigint NOT NULL DEFAULT 0,
    [PricingTableID_10] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_11] bigint NOT NULL DEFAULT 0,
    [PricingTableID_11] bigint NOT NULL DEFAULT 0,
    [PricingTableTypeID_12] bigint NOT NULL DEFAULT 0,
    [PricingTableID_12] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [PricingTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PricingEffectiveDate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PricingHeaderID] bigint NOT NULL,
    [EffectiveDate] datetime NULL,
    [EndDate] datetime NULL,
    [ReviewDate] datetime NULL,
    [FixedValue] float NOT NULL DEFAULT 0,
    [MinimumValue] float NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [Notes] nvarchar(max) NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [ClaimAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [MaximumQtyTypeEnum] int NOT NULL DEFAULT 0,
    [MaximumQty] decimal(18,6) NOT NULL DEFAULT 0,
    [Comments] nvarchar(max) NULL
)
GO

CREATE TABLE [PricingAuditLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PricingHeaderID] bigint NOT NULL DEFAULT 0,
    [PricingCodeID] bigint NOT NULL DEFAULT 0,
    [EffectiveDate] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [SourceIPAddress] nvarchar(50) NULL,
    [SourcePCName] nvarchar(100) NULL,
    [Description] nvarchar(max) NULL,
    [ChangeDate] datetime NULL,
    [LangID] bigint NOT NULL DEFAULT 1
)
GO

CREATE TABLE [PromotionPrice] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(255) NULL,
    [EffectiveDate] datetime NULL,
    [EndDate] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [CustomerGroupID] bigint NOT NULL DEFAULT 0,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [CreditorGroupID] bigint NOT NULL DEFAULT 0,
    [PriceType] int NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [ProductStyleID] bigint NOT NULL DEFAULT 0,
    [Qty] float NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [LimitRepeatFlag] int NOT NULL DEFAULT 0,
    [MaxRepeats] int NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [PromotionTypeID] bigint NOT NULL DEFAULT 0,
    [FreeQty] float NOT NULL DEFAULT 0,
    [Discount] float NOT NULL DEFAULT 0,
    [IsPercentageDiscount] int NOT NULL DEFAULT 0,
    [SupplyAltProductID] bigint NOT NULL DEFAULT 0,
    [SupplyAltProdGroupID] bigint NOT NULL DEFAULT 0,
    [SupplyAltProductStyleID] bigint NOT NULL DEFAULT 0,
    [SupplyAltUOMID] bigint NOT NULL DEFAULT 0,
    [SupplyAltPrice] float NOT NULL DEFAULT 0,
    [SupplyAltDiscount] float NOT NULL DEFAULT 0,
    [SupplyAltDiscountPercFlag] int NOT NULL DEFAULT 0,
    [SupplyAltQty] float NOT NULL DEFAULT 0,
    [SupplierInitiatedFlag] int NOT NULL DEFAULT 0,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [SupplierCreditClaimID] bigint NOT NULL DEFAULT 0,
    [MultipleProductsFlag] int NOT NULL DEFAULT 0,
    [MultipleCustomersFlag] int NOT NULL DEFAULT 0,
    [MultipleAltProductsFlag] int NOT NULL DEFAULT 0,
    [AllProductsFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PromotionPriceProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PromotionPriceID] bigint NOT NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [ProductStyleID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Multiplier] decimal(18,6) NOT NULL DEFAULT 0,
    [MinOrderDays] int NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PromotionPriceCustomer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PromotionPriceID] bigint NOT NULL,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [CustomerGroupID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PromotionPriceCustExclusion] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PromotionPriceID] bigint NOT NULL,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [CustomerGroupID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PromotionPriceAltProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PromotionPriceID] bigint NOT NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [ProductStyleID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0
)
GO

-- Products with their units, costs, styles and report groups, as frmProductPriceLevels reads them
-- (column types as the LANTAVIA.Entities classes hold them).
CREATE TABLE [Product] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [LongDescription] nvarchar(255) NULL,
    [ShortDescription] nvarchar(255) NULL,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [ProductTypeID] bigint NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [DGShippingDesc] nvarchar(255) NULL,
    [DGUNIDNumber] nvarchar(255) NULL,
    [DGUNIDNumberID] bigint NOT NULL DEFAULT 0,
    [TraceabilityID] bigint NOT NULL DEFAULT 0,
    [NonInventoryItem] int NOT NULL DEFAULT 0,
    [NonSaleableItem] int NOT NULL DEFAULT 0,
    [BuyItem] int NOT NULL DEFAULT 0,
    [MakeItem] int NOT NULL DEFAULT 0,
    [SOH_UOMID] bigint NOT NULL DEFAULT 0,
    [Purchase_UOMID] bigint NOT NULL DEFAULT 0,
    [Storage_UOMID] bigint NOT NULL DEFAULT 0,
    [Sales_UOMID] bigint NOT NULL DEFAULT 0,
    [Shipping_UOMID] bigint NOT NULL DEFAULT 0,
    [TaxRateID] bigint NOT NULL DEFAULT 0,
    [PackSize] float NOT NULL DEFAULT 0,
    [CostPrice] float NOT NULL DEFAULT 0,
    [KiloPriced] int NOT NULL DEFAULT 0,
    [FIFOAlertDays] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [DGEPGNumber] nvarchar(255) NULL,
    [DGPackTypeUOMID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [LastUpdated] datetime NULL,
    [ProductImage] varbinary(max) NULL,
    [FlashPoint] float NOT NULL DEFAULT 0,
    [Hazchem] nvarchar(255) NULL,
    [SDSEffectiveDate] datetime NULL,
    [IMDGCodePageNo] nvarchar(255) NULL,
    [ProtectionID] bigint NOT NULL DEFAULT 0,
    [PoisonSchedule] nvarchar(255) NULL,
    [ContainerType] nvarchar(255) NULL,
    [SpecificGravity] float NOT NULL DEFAULT 0,
    [ExciseDutyID] bigint NOT NULL DEFAULT 0,
    [LastCostDate] datetime NULL,
    [LastPurchaseCost] float NOT NULL DEFAULT 0,
    [LastPurchaseDate] datetime NULL,
    [LastLabourCost] float NOT NULL DEFAULT 0,
    [LastOverheadCost] float NOT NULL DEFAULT 0,
    [LastMaterialCost] float NOT NULL DEFAULT 0,
    [LastExternalProcCost] float NOT NULL DEFAULT 0,
    [LastPackagingCost] float NOT NULL DEFAULT 0,
    [LastProductionDate] datetime NULL,
    [LastLandedCost] float NOT NULL DEFAULT 0,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [AlwaysPackaged] bigint NOT NULL DEFAULT 0,
    [ShelfLifeInterval] int NOT NULL DEFAULT 0,
    [ShelfLifeIntervalID] bigint NOT NULL DEFAULT 0,
    [MfgDateRequired] int NOT NULL DEFAULT 0,
    [Wastage] float NOT NULL DEFAULT 0,
    [RcptTestInterval] int NOT NULL DEFAULT 0,
    [RcptTestIntervalID] bigint NOT NULL DEFAULT 0,
    [LastRcptTestDate] datetime NULL,
    [COARequired] int NOT NULL DEFAULT 0,
    [MandQARelease] int NOT NULL DEFAULT 0,
    [ReceiptQuSetID] bigint NOT NULL DEFAULT 0,
    [CompletionQuSetID] bigint NOT NULL DEFAULT 0,
    [DespatchQuSetID] bigint NOT NULL DEFAULT 0,
    [NoMixedPackages] int NOT NULL DEFAULT 0,
    [QATestInterval] int NOT NULL DEFAULT 0,
    [PurchaserID] bigint NOT NULL DEFAULT 0,
    [CostMethodID] bigint NOT NULL DEFAULT 0,
    [PackagePrefixID] bigint NOT NULL DEFAULT 0,
    [BatchStartQuSetID] bigint NOT NULL DEFAULT 0,
    [BatchFinishQuSetID] bigint NOT NULL DEFAULT 0,
    [BatchIntervalQuSetID] bigint NOT NULL DEFAULT 0,
    [ShiftStartQuSetID] bigint NOT NULL DEFAULT 0,
    [ShiftFinishQuSetID] bigint NOT NULL DEFAULT 0,
    [BatchIssueQuSetID] bigint NOT NULL DEFAULT 0,
    [ServingSize] decimal(18,6) NOT NULL DEFAULT 0,
    [PosRelDateFormatID] bigint NOT NULL DEFAULT 0,
    [IsPrototypeFlag] int NOT NULL DEFAULT 0,
    [PurchasingOfficerID] bigint NOT NULL DEFAULT 0,
    [PurchasingMethodID] bigint NOT NULL DEFAULT 0,
    [ReplenishMethodID] bigint NOT NULL DEFAULT 0,
    [SundryItem] int NOT NULL DEFAULT 0,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [SalesNotes] nvarchar(max) NULL,
    [SalesDescription] nvarchar(255) NULL,
    [FileMakerExternalID] bigint NOT NULL DEFAULT 0,
    [ProductLineID] bigint NOT NULL DEFAULT 0,
    [ProductSeriesID] bigint NOT NULL DEFAULT 0,
    [InwardScanTypeID] bigint NOT NULL DEFAULT 0,
    [OutwardScanTypeID] bigint NOT NULL DEFAULT 0,
    [StocktakeScanTypeID] bigint NOT NULL DEFAULT 0,
    [MovementScanTypeID] bigint NOT NULL DEFAULT 0,
    [FreeStorageDays] int NOT NULL DEFAULT 0,
    [SerialBatchLength] int NOT NULL DEFAULT 0,
    [StorageProdGroupID] bigint NOT NULL DEFAULT 0,
    [DefaultSalesOrderTypeID] bigint NOT NULL DEFAULT 0,
    [ProductSalesGroupID] bigint NOT NULL DEFAULT 0,
    [ProductFinanceGroupID] bigint NOT NULL DEFAULT 0,
    [PriorityReleaseFlag] int NOT NULL DEFAULT 0,
    [IsKitProduct] int NOT NULL DEFAULT 0,
    [IsKitAssembledPrePick] int NOT NULL DEFAULT 0,
    [KitDescription] nvarchar(255) NULL,
    [WEBBodyText] nvarchar(255) NULL,
    [CycleCountCategoryID] bigint NOT NULL DEFAULT 0,
    [AcceptableCountVariance] float NOT NULL DEFAULT 0,
    [WMSProductID] bigint NOT NULL DEFAULT 0,
    [ProductColourObjectID] bigint NOT NULL DEFAULT 0,
    [ProductColourObjectID2] bigint NOT NULL DEFAULT 0,
    [ProductColourObjectID3] bigint NOT NULL DEFAULT 0,
    [ProductMaterialID] bigint NOT NULL DEFAULT 0,
    [ProductColourID] bigint NOT NULL DEFAULT 0,
    [MFGProgrammingCode] nvarchar(255) NULL,
    [ProductStatsGroupID] bigint NOT NULL DEFAULT 0,
    [IsAccessoryKit] int NOT NULL DEFAULT 0,
    [ProductSizeID] bigint NOT NULL DEFAULT 0,
    [ProductStyleID] bigint NOT NULL DEFAULT 0,
    [DepartmentID] bigint NOT NULL DEFAULT 0,
    [useMFGProductGrainOrientation] int NOT NULL DEFAULT 0,
    [WeightTowball] float NOT NULL DEFAULT 0,
    [WeightTare] float NOT NULL DEFAULT 0,
    [WeightLoading] float NOT NULL DEFAULT 0,
    [IncludeSlipSheet] int NOT NULL DEFAULT 0,
    [Capacity] float NOT NULL DEFAULT 0,
    [CombustibleID] bigint NOT NULL DEFAULT 0,
    [SDSExpiryDate] datetime NULL,
    [MHFMixture] decimal(18,6) NOT NULL DEFAULT 0,
    [SecuritySensitiveFlag] int NOT NULL DEFAULT 0,
    [TemperaturecontrolMin] decimal(18,6) NOT NULL DEFAULT 0,
    [TemperatureControlMax] decimal(18,6) NOT NULL DEFAULT 0,
    [SADTMaxTemp] decimal(18,6) NOT NULL DEFAULT 0,
    [PallettypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Product_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [LongDescription] nvarchar(255) NULL,
    [ShortDescription] nvarchar(255) NULL,
    [DGShippingDesc] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ProdAltUOM] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [ConversionQty] float NOT NULL DEFAULT 0,
    [Length] float NOT NULL DEFAULT 0,
    [Width] float NOT NULL DEFAULT 0,
    [Height] float NOT NULL DEFAULT 0,
    [Volume] float NOT NULL DEFAULT 0,
    [Weight] float NOT NULL DEFAULT 0,
    [ListPrice] float NOT NULL DEFAULT 0,
    [ListPriceDate] datetime NULL,
    [Saleable] int NOT NULL DEFAULT 0,
    [CostPrice] float NOT NULL DEFAULT 0,
    [MinFillWeight] float NOT NULL DEFAULT 0,
    [MaxFillWeight] float NOT NULL DEFAULT 0,
    [TargetWeight] float NOT NULL DEFAULT 0,
    [DeclaredWeight] float NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [PrincipalBarcode] nvarchar(255) NULL,
    [GTINBarcode] nvarchar(255) NULL,
    [SKU] nvarchar(255) NULL,
    [IsAltSalesUOM] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [CommodityID] bigint NOT NULL DEFAULT 0
)
GO

-- A quantity (or a value per unit) of a product in unit @UOMID to and from the product's own unit:
-- [ProdAltUOM].[ConversionQty] is how many of the product's units one @UOMID holds.
CREATE FUNCTION [dbo].[ConvertToProductUOM] (@ProductID bigint, @UOMID bigint, @Value float)
RETURNS float
AS
BEGIN
    RETURN @Value * ISNULL((SELECT TOP 1 [ConversionQty] FROM [ProdAltUOM] WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID AND [ConversionQty] <> 0), 1)
END
GO

CREATE FUNCTION [dbo].[ConvertFromProductUOM] (@ProductID bigint, @UOMID bigint, @Value float)
RETURNS float
AS
BEGIN
    RETURN @Value / ISNULL((SELECT TOP 1 [ConversionQty] FROM [ProdAltUOM] WHERE [ProductID] = @ProductID AND [UOMID] = @UOMID AND [ConversionQty] <> 0), 1)
END
GO

CREATE TABLE [ProductCost] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [EffectiveDate] datetime NULL,
    [CostPrice] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [LabourCost] float NOT NULL DEFAULT 0,
    [OverheadCost] float NOT NULL DEFAULT 0,
    [MaterialCost] float NOT NULL DEFAULT 0,
    [ExternalProcCost] float NOT NULL DEFAULT 0,
    [PackagingCost] float NOT NULL DEFAULT 0,
    [ProvisionalFlag] int NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [FloorCost] float NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ProductStyle] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ProdReportGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PriceLevel] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(20) NOT NULL,
    [Description] nvarchar(100) NULL,
    [DiscountLevel] bigint NOT NULL DEFAULT 0,
    [DefaultDiscount] float NOT NULL DEFAULT 0,
    [MarkUpPercent] decimal(18,6) NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [Editable] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [ProductPriceLevel] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [EffectiveDate] datetime NULL,
    [PriceLevelID] bigint NOT NULL,
    [Price] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PricingMethodPriority] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(20) NOT NULL,
    [Description] nvarchar(100) NULL,
    [Priority] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EnumID] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PricingQuantityBreak] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PricingEffectiveDateID] bigint NOT NULL,
    [QtyFrom] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyTo] decimal(18,6) NOT NULL DEFAULT 0,
    [FixedValue] decimal(18,6) NOT NULL DEFAULT 0,
    [ValuePerUnit] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [UserPrinterPreferences] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL,
    [ReportItemID] bigint NOT NULL DEFAULT 0,
    [Destination] int NOT NULL DEFAULT 0,
    [PrinterName] nvarchar(255) NULL
)
GO

CREATE TABLE [Rounding] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Digit] int NOT NULL DEFAULT 0,
    [DirectionID] bigint NOT NULL DEFAULT 0,
    [NearestValue] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ClientPreferences] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupNameID] bigint NOT NULL DEFAULT 0,
    [FieldName] nvarchar(100) NOT NULL,
    [DefaultID] bigint NOT NULL DEFAULT 0,
    [Hide] int NOT NULL DEFAULT 0,
    [Mandatory] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [DefaultCode] nvarchar(100) NULL,
    [DefaultDesc] nvarchar(255) NULL
)
GO

-- ---------------------------------------------------------------- System, branches, warehouses, work centres (DBStructure)

CREATE TABLE [ModulesAvailable] (
    [ID] int NOT NULL PRIMARY KEY,
    [Description] nvarchar(100) NULL,
    [Installed] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [AuditLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL DEFAULT 0,
    [AuditTime] datetime NULL,
    [SourceEnum] int NOT NULL DEFAULT 0,
    [ActionEnum] int NOT NULL DEFAULT 0,
    [SourceIPAddress] nvarchar(50) NULL,
    [SourcePCName] nvarchar(100) NULL,
    [ReferenceCode] nvarchar(100) NULL,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [LangID] bigint NOT NULL DEFAULT 1,
    [VersionNumber] nvarchar(50) NULL,
    [Description] nvarchar(max) NULL,
    [AuditLogStandardMessageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Branch] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(20) NOT NULL,
    [Name] nvarchar(100) NULL
)
GO

CREATE TABLE [WMS_Warehouse] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(20) NOT NULL,
    [Description] nvarchar(100) NULL,
    [AddressID] bigint NOT NULL DEFAULT 0,
    [BranchID] bigint NOT NULL DEFAULT 0,
    [ContactPerson] nvarchar(100) NULL,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [UserDef1] nvarchar(255) NULL, [UserDef2] nvarchar(255) NULL, [UserDef3] nvarchar(255) NULL, [UserDef4] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [SingleBinProduct] int NOT NULL DEFAULT 0,
    [InStocktake] int NOT NULL DEFAULT 0,
    [RequireDefaultBin] int NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [WIPBinLocationID] bigint NOT NULL DEFAULT 0,
    [FGBinLocationID] bigint NOT NULL DEFAULT 0,
    [ReceiptLocationID] bigint NOT NULL DEFAULT 0,
    [DespatchLocationID] bigint NOT NULL DEFAULT 0,
    [CrossDockBinLocationID] bigint NOT NULL DEFAULT 0,
    [RFBarcodeFlag] int NOT NULL DEFAULT 0,
    [OperatorPickFlag] int NOT NULL DEFAULT 0,
    [IsShipper] int NOT NULL DEFAULT 0,
    [ParentWarehouseID] bigint NOT NULL DEFAULT 0,
    [UseCycleCounting] int NOT NULL DEFAULT 0,
    [LocalServerMachineName] nvarchar(100) NULL,
    [DropShipLocationID] bigint NOT NULL DEFAULT 0,
    [WarehouseImage] varbinary(max) NULL,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [OrderNumberPrefix] nvarchar(20) NULL,
    [StkTransferAdjustmentsLocationID] bigint NOT NULL DEFAULT 0,
    [AllocationSequence] int NOT NULL DEFAULT 0,
    [DaysInAdvance] int NOT NULL DEFAULT 0,
    [CutOffTime] datetime NULL,
    [AutoCreateCrossDockOrders] int NOT NULL DEFAULT 0,
    [GUID] nvarchar(50) NULL
)
GO

CREATE TABLE [WMS_Warehouse_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WMS_WarehouseID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(20) NULL,
    [Description] nvarchar(100) NULL,
    [ContactPerson] nvarchar(100) NULL,
    [UserDef1] nvarchar(255) NULL, [UserDef2] nvarchar(255) NULL, [UserDef3] nvarchar(255) NULL, [UserDef4] nvarchar(255) NULL
)
GO

CREATE TABLE [MFG_WorkCentre] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(20) NOT NULL,
    [Description] nvarchar(100) NULL,
    [ComponentsWhsID] bigint NOT NULL DEFAULT 0,
    [FinGoodsWhsID] bigint NOT NULL DEFAULT 0,
    [FinGoodsBinID] bigint NOT NULL DEFAULT 0,
    [GroupJobComplete] bigint NOT NULL DEFAULT 0,
    [NonSpecificLabour] int NOT NULL DEFAULT 0,
    [DirectHour] decimal(18,6) NOT NULL DEFAULT 0,
    [OverheadPerc] decimal(18,6) NOT NULL DEFAULT 0,
    [Offsite] int NOT NULL DEFAULT 0,
    [ReportSequence] int NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [IsAutoComplete] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [MFG_WorkCentre_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WorkCentreID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(20) NULL,
    [Description] nvarchar(100) NULL
)
GO

CREATE TABLE [MFG_WorkCentreShift] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WorkCentreID] bigint NOT NULL,
    [ShiftID] bigint NOT NULL,
    [Preference] int NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------- Custom fields of debtors, creditors and products (DBStructure)

CREATE TABLE [DebtorCustomField] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL,
    [CustomField1] nvarchar(255) NULL, [CustomField2] nvarchar(255) NULL, [CustomField3] nvarchar(255) NULL, [CustomField4] nvarchar(255) NULL, [CustomField5] nvarchar(255) NULL,
    [CustomField6] nvarchar(255) NULL, [CustomField7] nvarchar(255) NULL, [CustomField8] nvarchar(255) NULL, [CustomField9] nvarchar(255) NULL, [CustomField10] nvarchar(255) NULL,
    [CustomField11] nvarchar(255) NULL, [CustomField12] nvarchar(255) NULL, [CustomField13] nvarchar(255) NULL, [CustomField14] nvarchar(255) NULL, [CustomField15] nvarchar(255) NULL,
    [CustomField16] nvarchar(255) NULL, [CustomField17] nvarchar(255) NULL, [CustomField18] nvarchar(255) NULL, [CustomField19] nvarchar(255) NULL, [CustomField20] nvarchar(255) NULL,
    [CustomField21] nvarchar(255) NULL, [CustomField22] nvarchar(255) NULL, [CustomField23] nvarchar(255) NULL, [CustomField24] nvarchar(255) NULL, [CustomField25] nvarchar(255) NULL,
    [CustomField26] nvarchar(255) NULL, [CustomField27] nvarchar(255) NULL, [CustomField28] nvarchar(255) NULL, [CustomField29] nvarchar(255) NULL, [CustomField30] nvarchar(255) NULL,
    [CustomField31] nvarchar(255) NULL, [CustomField32] nvarchar(255) NULL, [CustomField33] nvarchar(255) NULL, [CustomField34] nvarchar(255) NULL, [CustomField35] nvarchar(255) NULL,
    [CustomField36] nvarchar(255) NULL, [CustomField37] nvarchar(255) NULL, [CustomField38] nvarchar(255) NULL, [CustomField39] nvarchar(255) NULL, [CustomField40] nvarchar(255) NULL
)
GO

CREATE TABLE [CreditorCustomField] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL,
    [CustomField1] nvarchar(255) NULL, [CustomField2] nvarchar(255) NULL, [CustomField3] nvarchar(255) NULL, [CustomField4] nvarchar(255) NULL, [CustomField5] nvarchar(255) NULL,
    [CustomField6] nvarchar(255) NULL, [CustomField7] nvarchar(255) NULL, [CustomField8] nvarchar(255) NULL, [CustomField9] nvarchar(255) NULL, [CustomField10] nvarchar(255) NULL,
    [CustomField11] nvarchar(255) NULL, [CustomField12] nvarchar(255) NULL, [CustomField13] nvarchar(255) NULL, [CustomField14] nvarchar(255) NULL, [CustomField15] nvarchar(255) NULL,
    [CustomField16] nvarchar(255) NULL, [CustomField17] nvarchar(255) NULL, [CustomField18] nvarchar(255) NULL, [CustomField19] nvarchar(255) NULL, [CustomField20] nvarchar(255) NULL,
    [CustomField21] nvarchar(255) NULL, [CustomField22] nvarchar(255) NULL, [CustomField23] nvarchar(255) NULL, [CustomField24] nvarchar(255) NULL, [CustomField25] nvarchar(255) NULL,
    [CustomField26] nvarchar(255) NULL, [CustomField27] nvarchar(255) NULL, [CustomField28] nvarchar(255) NULL, [CustomField29] nvarchar(255) NULL, [CustomField30] nvarchar(255) NULL,
    [CustomField31] nvarchar(255) NULL, [CustomField32] nvarchar(255) NULL, [CustomField33] nvarchar(255) NULL, [CustomField34] nvarchar(255) NULL, [CustomField35] nvarchar(255) NULL,
    [CustomField36] nvarchar(255) NULL, [CustomField37] nvarchar(255) NULL, [CustomField38] nvarchar(255) NULL, [CustomField39] nvarchar(255) NULL, [CustomField40] nvarchar(255) NULL
)
GO

CREATE TABLE [ProductCustomField] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL,
    [CustomField1] nvarchar(255) NULL, [CustomField2] nvarchar(255) NULL, [CustomField3] nvarchar(255) NULL, [CustomField4] nvarchar(255) NULL, [CustomField5] nvarchar(255) NULL,
    [CustomField6] nvarchar(255) NULL, [CustomField7] nvarchar(255) NULL, [CustomField8] nvarchar(255) NULL, [CustomField9] nvarchar(255) NULL, [CustomField10] nvarchar(255) NULL,
    [CustomField11] nvarchar(255) NULL, [CustomField12] nvarchar(255) NULL, [CustomField13] nvarchar(255) NULL, [CustomField14] nvarchar(255) NULL, [CustomField15] nvarchar(255) NULL,
    [CustomField16] nvarchar(255) NULL, [CustomField17] nvarchar(255) NULL, [CustomField18] nvarchar(255) NULL, [CustomField19] nvarchar(255) NULL, [CustomField20] nvarchar(255) NULL,
    [CustomField21] nvarchar(255) NULL, [CustomField22] nvarchar(255) NULL, [CustomField23] nvarchar(255) NULL, [CustomField24] nvarchar(255) NULL, [CustomField25] nvarchar(255) NULL,
    [CustomField26] nvarchar(255) NULL, [CustomField27] nvarchar(255) NULL, [CustomField28] nvarchar(255) NULL, [CustomField29] nvarchar(255) NULL, [CustomField30] nvarchar(255) NULL,
    [CustomField31] nvarchar(255) NULL, [CustomField32] nvarchar(255) NULL, [CustomField33] nvarchar(255) NULL, [CustomField34] nvarchar(255) NULL, [CustomField35] nvarchar(255) NULL,
    [CustomField36] nvarchar(255) NULL, [CustomField37] nvarchar(255) NULL, [CustomField38] nvarchar(255) NULL, [CustomField39] nvarchar(255) NULL, [CustomField40] nvarchar(255) NULL
)
GO

-- ---------------------------------------------------------------- Transport tables that pricing codes price by (DBStructure; types as the entity classes hold them)

CREATE TABLE [ChargeZone] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [FromDepotID] bigint NOT NULL DEFAULT 0,
    [ToDepotID] bigint NOT NULL DEFAULT 0,
    [FromDeliveryZoneID] bigint NOT NULL DEFAULT 0,
    [ToDeliveryZoneID] bigint NOT NULL DEFAULT 0,
    [FromAreaID] bigint NOT NULL DEFAULT 0,
    [ToAreaID] bigint NOT NULL DEFAULT 0,
    [TransportModeID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [TransitDays] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [ChargeZone_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [RouteHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [TotalKm] decimal(18,6) NOT NULL DEFAULT 0,
    [IsLocal] int NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [IsShipping] int NOT NULL DEFAULT 0,
    [TripTime] decimal(18,6) NOT NULL DEFAULT 0,
    [NonStandardFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Depot] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [ContactPerson] nvarchar(255) NULL,
    [AddressID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [BranchID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [RMWarehouseID] bigint NOT NULL DEFAULT 0,
    [TimeZoneID] bigint NOT NULL DEFAULT 0,
    [VirtualDepot] int NOT NULL DEFAULT 0,
    [ControllingDepotID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Depot_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [PickupDeliveryArea] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [DeliveryZoneID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [OnforwardFlag] int NOT NULL DEFAULT 0,
    [OnforwarderID] bigint NOT NULL DEFAULT 0,
    [DepotFlag] int NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [MetroLocationFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PickupDeliveryArea_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PickupDeliveryAreaID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [SenderReceiver] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [ContactPerson] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [AddressID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [PickupDeliveryAreaID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [DebtorDefault] int NOT NULL DEFAULT 0,
    [CreditorDefault] int NOT NULL DEFAULT 0,
    [SalesmanID] bigint NOT NULL DEFAULT 0,
    [SalesAreaID] bigint NOT NULL DEFAULT 0,
    [DealerID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [DropSequence] int NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [PreDeliveryConfirmation] int NOT NULL DEFAULT 0,
    [SalesWarehouseID] bigint NOT NULL DEFAULT 0,
    [MergeBackOrdersFlag] int NOT NULL DEFAULT 0,
    [SubcontractorChargeAccountID] bigint NOT NULL DEFAULT 0,
    [SubcontractorCalculationAccountID] bigint NOT NULL DEFAULT 0,
    [SenderReceiverGroupID] bigint NOT NULL DEFAULT 0,
    [DirectDeliveryFlag] int NOT NULL DEFAULT 0,
    [ConsignmentPickupOptionID] bigint NOT NULL DEFAULT 0,
    [VendorNumber] nvarchar(255) NULL,
    [ExciseDoesNotApply] int NOT NULL DEFAULT 0,
    [SpecialInstructions] nvarchar(255) NULL,
    [HandUnloadFlag] int NOT NULL DEFAULT 0,
    [TailLiftFlag] int NOT NULL DEFAULT 0,
    [DangerousGoodsFlag] int NOT NULL DEFAULT 0,
    [DefaultFileLocation] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SenderReceiver_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [ContactPerson] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Subcontractor] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [AdminFeePercentage] decimal(18,6) NOT NULL DEFAULT 0,
    [Licence] nvarchar(255) NULL,
    [ExpiryDate] datetime NULL,
    [VehicleMake] nvarchar(255) NULL,
    [VehicleModel] nvarchar(255) NULL,
    [VehicleYear] nvarchar(255) NULL,
    [VehicleRegistration] nvarchar(255) NULL,
    [VehicleRadioSerialNo] nvarchar(255) NULL,
    [VehicleCom] nvarchar(255) NULL,
    [Incorporated] int NOT NULL DEFAULT 0,
    [CostCalculationMethodPID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [WebAddress] nvarchar(255) NULL,
    [ConsignmentLabelFormatID] bigint NOT NULL DEFAULT 0,
    [RequiresFreightDimensions] int NOT NULL DEFAULT 0,
    [ConnotePrefix] nvarchar(255) NULL,
    [ConnoteNumberLength] int NOT NULL DEFAULT 0,
    [ConnoteNumberStartAt] bigint NOT NULL DEFAULT 0,
    [RequiresPackageWeight] int NOT NULL DEFAULT 0,
    [ServiceCodeID] bigint NOT NULL DEFAULT 0,
    [PostagePaid] bit NOT NULL DEFAULT 0,
    [DoNotAutoPrintLabels] int NOT NULL DEFAULT 0,
    [LabelPrinterName] nvarchar(255) NULL,
    [ImportConsignmentCost] bit NOT NULL DEFAULT 0,
    [APITypeID] bigint NOT NULL DEFAULT 0,
    [AccountNumber] nvarchar(255) NULL,
    [TrackAndTraceURL] nvarchar(255) NULL,
    [UseOwnLabels] bit NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_SubcontractorZone] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [TransitDays] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Driver] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeNo] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [LicenseTypeID] bigint NOT NULL DEFAULT 0,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [Position] nvarchar(255) NULL,
    [Comments] nvarchar(255) NULL,
    [EmployeeNotes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [EmployeeGroupID] bigint NOT NULL DEFAULT 0,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [Salary] float NOT NULL DEFAULT 0,
    [Allowance] float NOT NULL DEFAULT 0,
    [ContractID] bigint NOT NULL DEFAULT 0,
    [AddressID] bigint NOT NULL DEFAULT 0,
    [TelephoneNo] nvarchar(255) NULL,
    [AltPhoneNo] nvarchar(255) NULL,
    [EmailAddress] nvarchar(255) NULL,
    [LicenseStateID] bigint NOT NULL DEFAULT 0,
    [LicenseExpiryDate] datetime NULL,
    [LicenseCheckDate] datetime NULL,
    [DOB] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [MedCheckIntervalID] bigint NOT NULL DEFAULT 0,
    [MedicalOKFlag] int NOT NULL DEFAULT 0,
    [LastMedicalDate] datetime NULL,
    [NextMedicalDue] datetime NULL,
    [MedicalNotes] nvarchar(max) NULL,
    [IndustryBFMAccr] int NOT NULL DEFAULT 0,
    [AccreditationNo] nvarchar(255) NULL,
    [AccreditationCourseID] bigint NOT NULL DEFAULT 0,
    [DateIndustryAccred] datetime NULL,
    [CompanyBFMAccr] int NOT NULL DEFAULT 0,
    [DateCompanyAccred] datetime NULL,
    [LicenceNo] nvarchar(255) NULL,
    [GPSDriverID] nvarchar(255) NULL,
    [GPSPinCode] nvarchar(255) NULL,
    [GPSLastUpdated] datetime NULL,
    [Surname] nvarchar(255) NULL,
    [FirstName] nvarchar(255) NULL,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [HourlyRate] decimal(18,6) NOT NULL DEFAULT 0,
    [LoginQuSetID] bigint NOT NULL DEFAULT 0,
    [LogoffQuSetID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Driver_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeNo] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [Position] nvarchar(255) NULL,
    [Comments] nvarchar(255) NULL,
    [EmployeeNotes] nvarchar(max) NULL,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_VehicleType] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Tyres] int NOT NULL DEFAULT 0,
    [Spares] int NOT NULL DEFAULT 0,
    [KGCapacity] float NOT NULL DEFAULT 0,
    [CubicCapacity] float NOT NULL DEFAULT 0,
    [ContainerCapacity] float NOT NULL DEFAULT 0,
    [PreTripQuestionSetID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [AverageDistance] float NOT NULL DEFAULT 0,
    [CasualFlag] int NOT NULL DEFAULT 0,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [ManifestStartQuSetID] bigint NOT NULL DEFAULT 0,
    [ManifestCompleteQuSetID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [PrimeMoverFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_VehicleType_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [VehicleTypeID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ExtraCharge] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUpdatedUserID] bigint NOT NULL DEFAULT 0,
    [NonEditable] int NOT NULL DEFAULT 0,
    [ApplyFuelLevy] int NOT NULL DEFAULT 0,
    [ApplyToMinimum] int NOT NULL DEFAULT 0,
    [PricingCodePID] bigint NOT NULL DEFAULT 0,
    [UseCostCentreFlag] int NOT NULL DEFAULT 0,
    [ManualServiceFlag] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [ExtraCharge_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ExtraChargeID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [WMS_Principal] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [AllowPickSlipWithoutStock] int NOT NULL DEFAULT 0,
    [DespatchLabelMELNEREXFormID] bigint NOT NULL DEFAULT 0,
    [CycleCountLength] int NOT NULL DEFAULT 0,
    [UseCycleCounting] int NOT NULL DEFAULT 0,
    [DespatchDocketFormatID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WMS_BinClass] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

-- ---------------------------------------------------------------- Warehouse: purchase credits and requests, transfers, a customer's stock messages (DBStructure)

CREATE TABLE [PurchaseCredit] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [Charged] int NOT NULL DEFAULT 0,
    [ReceiverName] nvarchar(255) NULL,
    [RequestPrinted] int NOT NULL DEFAULT 0,
    [CreditNo] nvarchar(255) NULL,
    [CreditDate] datetime NULL,
    [ReceiverContactName] nvarchar(255) NULL,
    [DeliverByDate] datetime NULL,
    [Reference] nvarchar(255) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [RequestedByID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [PurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [Instructions] nvarchar(255) NULL,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalExtraCharges] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [CarrierID] bigint NOT NULL DEFAULT 0,
    [DespatchDocketPrinted] int NOT NULL DEFAULT 0,
    [PickingSlipPrinted] int NOT NULL DEFAULT 0,
    [DespatchDate] datetime NULL,
    [ReceiverTelephoneNo] nvarchar(255) NULL,
    [ConsignmentRef] nvarchar(255) NULL,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [ReceiverAddressID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseCreditLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseCreditID] bigint NOT NULL DEFAULT 0,
    [LineNumber] int NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProductUOMID] bigint NOT NULL DEFAULT 0,
    [QtyCredited] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyDespatched] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitCost] decimal(18,6) NOT NULL DEFAULT 0,
    [LineExtendedCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [Tax] decimal(18,6) NOT NULL DEFAULT 0,
    [LineTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [PurchaseCreditBatchDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseCreditID] bigint NOT NULL DEFAULT 0,
    [PurchaseCreditLineID] bigint NOT NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [BinLocationID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [QtyDespatched] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseCreditExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseCreditID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [ChargePriority] int NOT NULL DEFAULT 0,
    [ChargeQuantity] int NOT NULL DEFAULT 0,
    [ChargeTaxID] bigint NOT NULL DEFAULT 0,
    [TaxRate] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [ChargeTotal] float NOT NULL DEFAULT 0,
    [Comment] nvarchar(255) NULL,
    [ManualOverride] int NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [LocalChargeTotal] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseRequest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RequestNo] nvarchar(255) NULL,
    [RequestTypeID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [ReceiverManFlag] int NOT NULL DEFAULT 0,
    [ReceiverAddressID] bigint NOT NULL DEFAULT 0,
    [ReceiverName] nvarchar(255) NULL,
    [ReceiverContact] nvarchar(255) NULL,
    [ReceiverTelephone] nvarchar(255) NULL,
    [RequiredDate] datetime NULL,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [RequestDate] datetime NULL,
    [RequestNotes] nvarchar(max) NULL,
    [EmergencyFlag] int NOT NULL DEFAULT 0,
    [EmergencyReasonID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [ApprovedByID] bigint NOT NULL DEFAULT 0,
    [ApprovedDate] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [PurchaseRequestLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseRequestID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProductUOMID] bigint NOT NULL DEFAULT 0,
    [QtyRequested] float NOT NULL DEFAULT 0,
    [SOHQtyRequested] float NOT NULL DEFAULT 0,
    [QtyApproved] float NOT NULL DEFAULT 0,
    [SOHQtyApproved] float NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NULL,
    [RequiredDate] datetime NULL,
    [ApprovedDate] datetime NULL,
    [ApprovedByID] bigint NOT NULL DEFAULT 0,
    [LineStatusID] bigint NOT NULL DEFAULT 0,
    [PurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NULL,
    [UnitCost] float NOT NULL DEFAULT 0,
    [LineExtendedCost] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [Notes] nvarchar(255) NULL
)
GO

CREATE TABLE [RMS_Transactions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RecordID] bigint NOT NULL DEFAULT 0,
    [TransactionType] int NOT NULL DEFAULT 0,
    [TransferID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [LocationID] bigint NOT NULL DEFAULT 0,
    [TransactionDate] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [Details] nvarchar(max) NULL
)
GO

CREATE TABLE [RMS_PickPutaway] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TransferID] bigint NOT NULL DEFAULT 0,
    [RecordID] bigint NOT NULL DEFAULT 0,
    [OldWarehouseID] bigint NOT NULL DEFAULT 0,
    [OldLocationID] bigint NOT NULL DEFAULT 0,
    [NewWarehouseID] bigint NOT NULL DEFAULT 0,
    [NewLocationID] bigint NOT NULL DEFAULT 0,
    [Status] int NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EntryDate] datetime NULL
)
GO

CREATE TABLE [GM_STRIN_rec] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GMSTRIN_BATCHNO] nvarchar(255) NULL,
    [GMSTRIN_MESSAGETYPE] nvarchar(255) NULL,
    [GMSTRIN_LINENUMBER] int NOT NULL DEFAULT 0,
    [GMSTRIN_CUSTORDERNO] nvarchar(255) NULL,
    [GMSTRIN_ORDERDATE] datetime NULL,
    [GMSTRIN_CUSTORDERTYPE] nvarchar(255) NULL,
    [GMSTRIN_PRODUCTCODE] nvarchar(255) NULL,
    [GMSTRIN_REFERENCE] nvarchar(255) NULL,
    [GMSTRIN_TRANSACTIONQTY] float NOT NULL DEFAULT 0,
    [GMSTRIN_PORDERNUMBER] nvarchar(255) NULL,
    [GMSTRIN_DELIVERYDOCKETNO] nvarchar(255) NULL,
    [GMSTRIN_INVOICENUMBER] nvarchar(255) NULL,
    [GMSTRIN_CANCELTYPE] int NOT NULL DEFAULT 0,
    [GMSTRIN_CANCELSUCCESSFLAG] int NOT NULL DEFAULT 0,
    [GMSTRIN_COMMENTS] nvarchar(255) NULL,
    [GMSTRIN_DOWNLOADDATE] datetime NULL,
    [GMSTRIN_DOWNLOADFLAG] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [GM_STROut_rec] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GMSTROUT_BATCHNO] nvarchar(255) NULL,
    [GMSTROUT_MESSAGETYPE] nvarchar(255) NULL,
    [GMSTROUT_CUSTOMERORDERNO] nvarchar(255) NULL,
    [GMSTROUT_CUSTOMERORDERTYPE] nvarchar(255) NULL,
    [GMSTROUT_LINENUMBER] int NOT NULL DEFAULT 0,
    [GMSTROUT_PRODUCTCODE] nvarchar(255) NULL,
    [GMSTROUT_DOCUMENTDATE] datetime NULL,
    [GMSTROUT_TRANSACTIONQTY] float NOT NULL DEFAULT 0,
    [GMSTROUT_SHIPNAME_INSTRUCTIONS1] nvarchar(255) NULL,
    [GMSTROUT_SHIPADD1_INSTRUCTIONS2] nvarchar(255) NULL,
    [GMSTROUT_SHIPADD2_INSTRUCTIONS3] nvarchar(255) NULL,
    [GMSTROUT_SHIPADD3_INSTRUCTIONS4] nvarchar(255) NULL,
    [GMSTROUT_CANCELTYPE] int NOT NULL DEFAULT 0,
    [GMSTROUT_COD_AMOUNTTOCOLLECT] float NOT NULL DEFAULT 0,
    [GMSTROUT_DOCUMENTTYPE] int NOT NULL DEFAULT 0,
    [GMSTROUT_COMMENT] nvarchar(255) NULL,
    [GMSTROUT_NAMEOFPERSONPAYING] nvarchar(255) NULL,
    [GMSTROUT_DOWNLOADDATE] datetime NULL,
    [GMSTROUT_PROCESSED] int NOT NULL DEFAULT 0,
    [GMSTROUT_PROCESSEDDATE] datetime NULL,
    [GMSTROUT_ORDERID] bigint NOT NULL DEFAULT 0,
    [GMSTROUT_CONSIGNMENTID] bigint NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------- Finance and manufacturing (DBStructure; types as the entity classes hold them)

CREATE TABLE [Shift] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [StartTime] datetime NULL,
    [EndTime] datetime NULL,
    [RunsOverMidnight] int NOT NULL DEFAULT 0,
    [OverallHours] decimal(18,6) NOT NULL DEFAULT 0,
    [DailyOverheadPerc] decimal(18,6) NOT NULL DEFAULT 0,
    [AutoScheduleMinutes] int NOT NULL DEFAULT 0,
    [Monday] int NOT NULL DEFAULT 0,
    [Tuesday] int NOT NULL DEFAULT 0,
    [Wednesday] int NOT NULL DEFAULT 0,
    [Thursday] int NOT NULL DEFAULT 0,
    [Friday] int NOT NULL DEFAULT 0,
    [Saturday] int NOT NULL DEFAULT 0,
    [Sunday] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Debtor] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorNo] nvarchar(255) NULL,
    [DebtorName] nvarchar(255) NULL,
    [PostalAddressID] bigint NOT NULL DEFAULT 0,
    [PostalBranchID] bigint NOT NULL DEFAULT 0,
    [PostalContactPerson] nvarchar(255) NULL,
    [OperationalAddressID] bigint NOT NULL DEFAULT 0,
    [OperationalBranchID] bigint NOT NULL DEFAULT 0,
    [OperationalContactPerson] nvarchar(255) NULL,
    [OperationalSame] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [TermsID] bigint NOT NULL DEFAULT 0,
    [CreditTypeID] bigint NOT NULL DEFAULT 0,
    [CreditLimit] float NOT NULL DEFAULT 0,
    [GroupCreditLimit] int NOT NULL DEFAULT 0,
    [AccountStatusID] bigint NOT NULL DEFAULT 0,
    [CreditorAppicationlOnFile] int NOT NULL DEFAULT 0,
    [TaxExemptFlag] int NOT NULL DEFAULT 0,
    [TaxExempt] nvarchar(255) NULL,
    [SalesDiscountPercentage] float NOT NULL DEFAULT 0,
    [SettlementDiscountPercentage] float NOT NULL DEFAULT 0,
    [IsParent] int NOT NULL DEFAULT 0,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [CreditCheck] int NOT NULL DEFAULT 0,
    [PricingCodeID] bigint NOT NULL DEFAULT 0,
    [ProofOfDelivery] int NOT NULL DEFAULT 0,
    [MinimumOrderValue] float NOT NULL DEFAULT 0,
    [OrderNoRequired] int NOT NULL DEFAULT 0,
    [Partial_BackOrder] int NOT NULL DEFAULT 0,
    [InvoiceTypeID] bigint NOT NULL DEFAULT 0,
    [PrintInvoice] int NOT NULL DEFAULT 0,
    [InvoiceMethodID] bigint NOT NULL DEFAULT 0,
    [PaymentDetailID] bigint NOT NULL DEFAULT 0,
    [StatementPrint] int NOT NULL DEFAULT 0,
    [SalesGroupID] bigint NOT NULL DEFAULT 0,
    [SalesManID] bigint NOT NULL DEFAULT 0,
    [SalesAreaID] bigint NOT NULL DEFAULT 0,
    [CustomGroupID] bigint NOT NULL DEFAULT 0,
    [DateOpened] datetime NULL,
    [DateClosed] datetime NULL,
    [DateReceivership] datetime NULL,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [ABN] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [CurrentBalance] float NOT NULL DEFAULT 0,
    [InsuranceFlag] int NOT NULL DEFAULT 0,
    [InsuranceChargeType] bigint NOT NULL DEFAULT 0,
    [ApplyDGRateFlag] int NOT NULL DEFAULT 0,
    [ApplyDGRateChargeType] bigint NOT NULL DEFAULT 0,
    [DebtorPricingMethod] bigint NOT NULL DEFAULT 0,
    [CostCentreID] bigint NOT NULL DEFAULT 0,
    [DefaultBank] nvarchar(255) NULL,
    [DefaultBSB] nvarchar(255) NULL,
    [TaxTypeID] bigint NOT NULL DEFAULT 0,
    [FranchiseID] bigint NOT NULL DEFAULT 0,
    [DaysLateAllowed] int NOT NULL DEFAULT 0,
    [DaysEarlyAllowed] int NOT NULL DEFAULT 0,
    [PercUnderAllowed] decimal(18,6) NOT NULL DEFAULT 0,
    [PercOverAllowed] decimal(18,6) NOT NULL DEFAULT 0,
    [CN_Line_CubicMandatory] int NOT NULL DEFAULT 0,
    [CN_Line_WeightMandatory] int NOT NULL DEFAULT 0,
    [AutoPrintEDIConsignment] int NOT NULL DEFAULT 0,
    [AttachConnoteListToInvoiceEmail] int NOT NULL DEFAULT 0,
    [OverseasDebtor] int NOT NULL DEFAULT 0,
    [InvoiceIntervalID] bigint NOT NULL DEFAULT 0,
    [ConsignmentPricingMethod] bigint NOT NULL DEFAULT 0,
    [WeightBasicChargeMethod] bigint NOT NULL DEFAULT 0,
    [CompBranch] nvarchar(255) NULL,
    [Logo] nvarchar(255) NULL,
    [UseLogoOnDespatchDoc] int NOT NULL DEFAULT 0,
    [DespatchCopyNames] nvarchar(255) NULL,
    [OverrideDefaultDespatchCopyNames] int NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [AltCustomerGroupID] bigint NOT NULL DEFAULT 0,
    [AutoPrintConsignment] int NOT NULL DEFAULT 0,
    [ConsignPrinterName] nvarchar(255) NULL,
    [AutoPrintConsignLabel] int NOT NULL DEFAULT 0,
    [LabelPrinterName] nvarchar(255) NULL,
    [ItemCommodityID] bigint NOT NULL DEFAULT 0,
    [PalletCommodityID] bigint NOT NULL DEFAULT 0,
    [UseLogoDangerousGoodsDoc] int NOT NULL DEFAULT 0,
    [CustomMessageDG] nvarchar(255) NULL,
    [UseCustomMessageDG] int NOT NULL DEFAULT 0,
    [FixedPricingDate] datetime NULL,
    [DeliverySequenceInRun] int NOT NULL DEFAULT 0,
    [DocumentCopies] int NOT NULL DEFAULT 0,
    [StockReturnOnHold] int NOT NULL DEFAULT 0,
    [TradingName] nvarchar(255) NULL,
    [DelivDocPrintPickFees] int NOT NULL DEFAULT 0,
    [DelivDocPrintFreightCharges] int NOT NULL DEFAULT 0,
    [DelivDocPrintProductSell] int NOT NULL DEFAULT 0,
    [MinShelfLifePerc] int NOT NULL DEFAULT 0,
    [ConsignBarcodeFmtID] bigint NOT NULL DEFAULT 0,
    [PromptAddConsignments] int NOT NULL DEFAULT 0,
    [ShowSKUInInvoiceAttachment] int NOT NULL DEFAULT 0,
    [WMSInvoicePrintingFormatID] bigint NOT NULL DEFAULT 0,
    [WMSInvoiceEmailFormatID] bigint NOT NULL DEFAULT 0,
    [ConsignmentPickupOptionID] bigint NOT NULL DEFAULT 0,
    [AttachInvoiceSummary] int NOT NULL DEFAULT 0,
    [StatementOutstandingInvOnly] int NOT NULL DEFAULT 0,
    [InvoiceParent] int NOT NULL DEFAULT 0,
    [FreeStorageDays] int NOT NULL DEFAULT 0,
    [MinTrolleyLevel] int NOT NULL DEFAULT 0,
    [UseDebtorRateOnlyFlag] int NOT NULL DEFAULT 0,
    [SundryFlag] int NOT NULL DEFAULT 0,
    [SupportFeeIncasePerc] decimal(18,6) NOT NULL DEFAULT 0,
    [ExternalIdentifier] nvarchar(255) NULL,
    [RequireEPGFlag] int NOT NULL DEFAULT 0,
    [EDIResponseNonImported] int NOT NULL DEFAULT 0,
    [AllowConsolidatedPricing] int NOT NULL DEFAULT 0,
    [FinancedFlag] int NOT NULL DEFAULT 0,
    [FinanceBankAccountID] bigint NOT NULL DEFAULT 0,
    [BillingAccount] nvarchar(255) NULL,
    [DefaultFileLocation] nvarchar(255) NULL,
    [WMSReferenceNumber] nvarchar(255) NULL,
    [TMSReferenceNumber] nvarchar(255) NULL,
    [PickupCutOffTime] datetime NULL
)
GO

CREATE TABLE [Debtor_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [DebtorNo] nvarchar(255) NULL,
    [DebtorName] nvarchar(255) NULL,
    [PostalContactPerson] nvarchar(255) NULL,
    [OperationalContactPerson] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [TaxExempt] nvarchar(255) NULL,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [CompBranch] nvarchar(255) NULL
)
GO

CREATE TABLE [Creditor] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [PostalContactPerson] nvarchar(255) NULL,
    [OperationalContactPerson] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [CompBranch] nvarchar(255) NULL,
    [ABN] nvarchar(255) NULL,
    [CreditorTypeID] bigint NOT NULL DEFAULT 0,
    [IsOverseasCreditor] int NOT NULL DEFAULT 0,
    [LodgementReference] nvarchar(255) NULL,
    [PostalAddressID] bigint NOT NULL DEFAULT 0,
    [OperationalAddressID] bigint NOT NULL DEFAULT 0,
    [TermsID] bigint NOT NULL DEFAULT 0,
    [PaymentTypeID] bigint NOT NULL DEFAULT 0,
    [CreditorGroupID] bigint NOT NULL DEFAULT 0,
    [CurrentBalance] decimal(18,6) NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [Creditor_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [PostalContactPerson] nvarchar(255) NULL,
    [OperationalContactPerson] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [UserDef1] nvarchar(255) NULL,
    [UserDef2] nvarchar(255) NULL,
    [UserDef3] nvarchar(255) NULL,
    [UserDef4] nvarchar(255) NULL,
    [CompBranch] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_GL_Calendar] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [YearID] bigint NOT NULL DEFAULT 0,
    [GLPeriod] nvarchar(255) NULL,
    [PeriodName] nvarchar(255) NULL,
    [PeriodShortName] nvarchar(255) NULL,
    [PeriodStartDate] datetime NULL,
    [PeriodEndDate] datetime NULL,
    [PeriodStatusID] bigint NOT NULL DEFAULT 0,
    [DebtorsReceiptsStatusID] bigint NOT NULL DEFAULT 0,
    [DebtorsInvoicingStatusID] bigint NOT NULL DEFAULT 0,
    [CreditorsInvoicesStatusID] bigint NOT NULL DEFAULT 0,
    [CreditorsPaymentsStatusID] bigint NOT NULL DEFAULT 0,
    [CreditorStatusID] bigint NOT NULL DEFAULT 0,
    [DebtorStatusID] bigint NOT NULL DEFAULT 0,
    [InventoryStatusID] bigint NOT NULL DEFAULT 0,
    [FAStatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_GL_Year] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [YearStatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_JournalHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JournalNo] nvarchar(255) NULL,
    [JournalTypeID] bigint NOT NULL DEFAULT 0,
    [JournalDate] datetime NULL,
    [JournalDescription] nvarchar(max) NULL,
    [JournalReference] nvarchar(255) NULL,
    [BatchNo] nvarchar(255) NULL,
    [FolioNo] nvarchar(255) NULL,
    [GL_PeriodID] bigint NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxAmount] float NOT NULL DEFAULT 0,
    [TaxOverrideFlag] int NOT NULL DEFAULT 0,
    [SalePurchaseFlag] int NOT NULL DEFAULT 0,
    [IsBankRec] int NOT NULL DEFAULT 0,
    [ReviewProcessStatusID] bigint NOT NULL DEFAULT 0,
    [ReverseJournalReferenceID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [ApprovedByID] bigint NOT NULL DEFAULT 0,
    [ApprovedDate] datetime NULL,
    [PostedByID] bigint NOT NULL DEFAULT 0,
    [PostedDate] datetime NULL,
    [LastUpdateByID] bigint NOT NULL DEFAULT 0,
    [LastUpdateDate] datetime NULL,
    [Synced] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_JournalDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JournalHeaderID] bigint NOT NULL DEFAULT 0,
    [JournalLineNo] int NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [IsReconciled] int NOT NULL DEFAULT 0,
    [ParentJournalID] bigint NOT NULL DEFAULT 0,
    [EnteredAmount] float NOT NULL DEFAULT 0,
    [BASCategoryID] bigint NOT NULL DEFAULT 0,
    [ExchangeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

-- Journal sync across databases (lib/Multicompany SyncJournal, the server's journal timer).
CREATE TABLE [CompanyChild] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyCode] nvarchar(50) NULL,
    [DatabaseName] nvarchar(255) NULL,
    [IPAddress] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL,
    [PortNumber] int NOT NULL DEFAULT 0,
    [UserName] nvarchar(255) NULL
)
GO

CREATE TABLE [ChildAccountMapping] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyChildID] bigint NOT NULL DEFAULT 0,
    [ChildAccountID] bigint NOT NULL DEFAULT 0,
    [ChildAccountCode] nvarchar(50) NULL,
    [ChildAccountDesc] nvarchar(255) NULL,
    [AccountID] bigint NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [ChildCostCentreMapping] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompanyChildID] bigint NOT NULL DEFAULT 0,
    [ChildCostCentreID] bigint NOT NULL DEFAULT 0,
    [ChildCostCentreCode] nvarchar(50) NULL,
    [ChildCostCentreDesc] nvarchar(255) NULL,
    [CostCentreID] bigint NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [FMS_DistributionDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JournalHeaderID] bigint NOT NULL DEFAULT 0,
    [DocumentTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentRefID] bigint NOT NULL DEFAULT 0,
    [DocumentDate] datetime NULL,
    [GL_PeriodID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [ExchangeRate] float NOT NULL DEFAULT 0,
    [JournalLineID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TransactionTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentReferenceID] bigint NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [OriginalDate] datetime NULL,
    [RecordDate] datetime NULL,
    [TransactionDate] datetime NULL,
    [TransactionAmount] float NOT NULL DEFAULT 0,
    [DueDate] datetime NULL,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [OriginalAmount] float NOT NULL DEFAULT 0,
    [OpeningBalanceAmount] float NOT NULL DEFAULT 0,
    [ClosingBalanceAmount] float NOT NULL DEFAULT 0,
    [PaymentTypeID] bigint NOT NULL DEFAULT 0,
    [PaymentReferenceID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID_FullyPaid_Allocated] bigint NOT NULL DEFAULT 0,
    [AutoAllocation] int NOT NULL DEFAULT 0,
    [IsReversed] int NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_BankAccount] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BankID] bigint NOT NULL DEFAULT 0,
    [AccountName] nvarchar(255) NULL,
    [AccountNo] nvarchar(255) NULL,
    [BSBNo] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_GL_Account] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AccountID] bigint NOT NULL DEFAULT 0,
    [GL_AccountNo] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_GL_Location] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_GL_Location_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_Account] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AccountNo] nvarchar(255) NULL,
    [RequiresApproval] int NOT NULL DEFAULT 0,
    [AccountName] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_Account_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FMS_AccountID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [AccountNo] nvarchar(255) NULL,
    [AccountName] nvarchar(255) NULL
)
GO

CREATE TABLE [VALLATRO_FMWorkCentre] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [MinQuantity] float NOT NULL DEFAULT 0,
    [MaxQuantity] float NOT NULL DEFAULT 0,
    [DefaultQuantity] float NOT NULL DEFAULT 0,
    [Lastupdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [IsDefault] int NOT NULL DEFAULT 0,
    [CapacityUOMID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_Wastage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [FormulaLineID] bigint NOT NULL DEFAULT 0,
    [FinishedProductID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Wastage] decimal(18,6) NOT NULL DEFAULT 0,
    [TargetAmount] float NOT NULL DEFAULT 0,
    [TargetUOMID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_TSTimeCardUpdate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [ShiftID] bigint NOT NULL DEFAULT 0,
    [ShiftStartDate] datetime NULL,
    [TimeCardsUpdatedFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_TSTimeCardUpdateDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [VALLATRO_TSTimeCardUpdateID] bigint NOT NULL DEFAULT 0,
    [MFG_TimeCardID] bigint NOT NULL DEFAULT 0,
    [HoursAdded] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_BOMProcess] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BOMID] bigint NOT NULL DEFAULT 0,
    [OtherBOMID] bigint NOT NULL DEFAULT 0,
    [DrawingReference] nvarchar(255) NULL,
    [OtherBOMName] nvarchar(255) NULL,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TopLevel] bigint NOT NULL DEFAULT 0,
    [SortingPosition] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Level] int NOT NULL DEFAULT 0,
    [DebitAssemblyOnly] int NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [UnitLength] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitCount] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [IsAddedProduct] int NOT NULL DEFAULT 0,
    [ReplaceProductID] int NOT NULL DEFAULT 0,
    [AppliedToSubJobID] bigint NOT NULL DEFAULT 0,
    [ExpectedBinID] bigint NOT NULL DEFAULT 0,
    [ExpectedQtyToPick] decimal(18,6) NOT NULL DEFAULT 0,
    [ExpectedStockDate] datetime NULL,
    [ReplenIsManual] int NOT NULL DEFAULT 0,
    [ReplenishMethodID] bigint NOT NULL DEFAULT 0,
    [WastagePercentApplied] decimal(18,6) NOT NULL DEFAULT 0,
    [OriginalProductID] bigint NOT NULL DEFAULT 0,
    [SubstituteProductColourObjectID] bigint NOT NULL DEFAULT 0,
    [ApplyProductGrainOrientation] int NOT NULL DEFAULT 0,
    [BOMProcessID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_JobProcess] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NOT NULL DEFAULT 0,
    [OtherBOMID] bigint NOT NULL DEFAULT 0,
    [DrawingReference] nvarchar(255) NULL,
    [OtherBOMName] nvarchar(255) NULL,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TopLevel] bigint NOT NULL DEFAULT 0,
    [SortingPosition] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Level] int NOT NULL DEFAULT 0,
    [DebitAssemblyOnly] int NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [UnitLength] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitCount] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [IsAddedProduct] int NOT NULL DEFAULT 0,
    [ReplaceProductID] int NOT NULL DEFAULT 0,
    [AppliedToSubJobID] bigint NOT NULL DEFAULT 0,
    [ExpectedBinID] bigint NOT NULL DEFAULT 0,
    [ExpectedQtyToPick] decimal(18,6) NOT NULL DEFAULT 0,
    [ExpectedStockDate] datetime NULL,
    [ReplenIsManual] int NOT NULL DEFAULT 0,
    [ReplenishMethodID] bigint NOT NULL DEFAULT 0,
    [WastagePercentApplied] decimal(18,6) NOT NULL DEFAULT 0,
    [OriginalProductID] bigint NOT NULL DEFAULT 0,
    [SubstituteProductColourObjectID] bigint NOT NULL DEFAULT 0,
    [ApplyProductGrainOrientation] int NOT NULL DEFAULT 0,
    [BOMProcessID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_Job] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobNumber] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [BOMID] bigint NOT NULL DEFAULT 0,
    [RoutingID] bigint NOT NULL DEFAULT 0,
    [SpecialJobFlag] int NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [OriginalQuantity] float NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [JobDate] datetime NULL,
    [DateRequired] datetime NULL,
    [ScheduledStartDate] datetime NULL,
    [ScheduledFinishDate] datetime NULL,
    [DateCompleted] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [FGWarehouseID] bigint NOT NULL DEFAULT 0,
    [BudgetHours] float NOT NULL DEFAULT 0,
    [BudgetAmount] float NOT NULL DEFAULT 0,
    [ActualHours] float NOT NULL DEFAULT 0,
    [ActualHoursEntered] float NOT NULL DEFAULT 0,
    [LabourRate] float NOT NULL DEFAULT 0,
    [ActualAmount] float NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [DebitMaterial] int NOT NULL DEFAULT 0,
    [CreditFinishedGoods] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [OutstandingQuantity] float NOT NULL DEFAULT 0,
    [CompletedQuantity] float NOT NULL DEFAULT 0,
    [RunNumber] int NOT NULL DEFAULT 0,
    [RunReference] nvarchar(255) NULL,
    [Drawing] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [PrintVersion] int NOT NULL DEFAULT 0,
    [SalesOrderLineID] bigint NOT NULL DEFAULT 0,
    [TotalLabourCost] float NOT NULL DEFAULT 0,
    [TotalOverheadCost] float NOT NULL DEFAULT 0,
    [TotalMaterialCost] float NOT NULL DEFAULT 0,
    [TotalExternalProcCost] float NOT NULL DEFAULT 0,
    [LastCompletionDate] datetime NULL,
    [ActivePickJobID] bigint NOT NULL DEFAULT 0,
    [PickedQty] float NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [ParentJobID] bigint NOT NULL DEFAULT 0,
    [TopMostJobID] bigint NOT NULL DEFAULT 0,
    [ChassisID] bigint NOT NULL DEFAULT 0,
    [ExternalJobID] bigint NOT NULL DEFAULT 0,
    [RequestCompletion] int NOT NULL DEFAULT 0,
    [RequestCompletionDate] datetime NULL,
    [RequestCompletionUserID] bigint NOT NULL DEFAULT 0,
    [UseParentWorkCentre] int NOT NULL DEFAULT 0,
    [RequireDateRecalc] int NOT NULL DEFAULT 0,
    [IsRunReleased] int NOT NULL DEFAULT 0,
    [ProductionSequence] bigint NOT NULL DEFAULT 0,
    [RunJobSequence] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_JobScrap] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NOT NULL DEFAULT 0,
    [ScrapDate] datetime NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [ReasonDesc] nvarchar(max) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL
)
GO

CREATE TABLE [MFG_JobVariance] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [NewProductID] bigint NOT NULL DEFAULT 0,
    [DateChanged] datetime NULL,
    [Quantity] float NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [ReasonDesc] nvarchar(max) NULL,
    [NewQuantity] float NOT NULL DEFAULT 0,
    [DateRequired] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [PrintVersion] int NOT NULL DEFAULT 0,
    [VariationType] int NOT NULL DEFAULT 0,
    [AmountAllocated] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_Formula] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [BaseQty] decimal(18,6) NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Version] int NOT NULL DEFAULT 0,
    [IsPrototypeFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCard] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchNumber] nvarchar(255) NULL,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [ProcedureID] bigint NOT NULL DEFAULT 0,
    [FMWorkCentreID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [ScheduledDate] datetime NULL,
    [ScheduledEndDate] datetime NULL,
    [Quantity] float NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Labelling] nvarchar(255) NULL,
    [Packaging] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [StartBatchTime] datetime NULL,
    [FinishBatchTime] datetime NULL,
    [Hours] float NOT NULL DEFAULT 0,
    [OverheadHours] float NOT NULL DEFAULT 0,
    [PercYield] float NOT NULL DEFAULT 0,
    [ConformFlag] int NOT NULL DEFAULT 0,
    [QCSpecGravity] float NOT NULL DEFAULT 0,
    [QCDateTested] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [PrintVersion] int NOT NULL DEFAULT 0,
    [CompletedPrintFlag] int NOT NULL DEFAULT 0,
    [CompletionDate] datetime NULL,
    [TestedByID] bigint NOT NULL DEFAULT 0,
    [ReviewedByID] bigint NOT NULL DEFAULT 0,
    [IssuedDate] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [MasterBatchID] bigint NOT NULL DEFAULT 0,
    [QtyCompleted] decimal(18,6) NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [TotalLabourCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalMaterialCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalOverheadCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalPackagingCost] decimal(18,6) NOT NULL DEFAULT 0,
    [FormulaQty] decimal(18,6) NOT NULL DEFAULT 0,
    [ParentBatchCardID] bigint NOT NULL DEFAULT 0,
    [TopMostBatchCardID] bigint NOT NULL DEFAULT 0,
    [ActivePickJobID] bigint NOT NULL DEFAULT 0,
    [PickedQty] float NOT NULL DEFAULT 0,
    [TargetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TargetUOMID] bigint NOT NULL DEFAULT 0,
    [MultipleProdFlag] int NOT NULL DEFAULT 0,
    [EstDueDate] datetime NULL
)
GO

CREATE TABLE [VALLATRO_BatchCardCompletePart] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [BatchCompletionID] bigint NOT NULL DEFAULT 0,
    [BatchCardPartsUsedID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [Quantity] float NOT NULL DEFAULT 0,
    [MixName] nvarchar(255) NULL,
    [IssueNo] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardHistory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LogWhen] datetime NULL,
    [ActionType] int NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [BatchCardID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [StdQuantity] float NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [ActualQuantity] float NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [SOHStdQuantity] float NOT NULL DEFAULT 0,
    [SOHActualQty] float NOT NULL DEFAULT 0,
    [ProductCost] float NOT NULL DEFAULT 0,
    [MixName] nvarchar(255) NULL,
    [SOHStdQtyCompleted] float NOT NULL DEFAULT 0,
    [IsPackaging] int NOT NULL DEFAULT 0,
    [IsPrePack] int NOT NULL DEFAULT 0,
    [Wastage] decimal(18,6) NOT NULL DEFAULT 0,
    [TargetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TargetUOMID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardLoadSeq] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardPartsUsedID] bigint NOT NULL DEFAULT 0,
    [SplitOriginalID] bigint NOT NULL DEFAULT 0,
    [SeqPickedQty] float NOT NULL DEFAULT 0,
    [SeqUsedQty] float NOT NULL DEFAULT 0,
    [DoNotLoad] int NOT NULL DEFAULT 0,
    [ReadyToLoad] int NOT NULL DEFAULT 0,
    [Sequence] int NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [StartTime] datetime NULL,
    [EndTime] datetime NULL,
    [BatchHasBeenSplit] int NOT NULL DEFAULT 0,
    [ThisLoadComplete] int NOT NULL DEFAULT 0,
    [LoadFullyUsed] int NOT NULL DEFAULT 0,
    [UsedForOutputQty] float NOT NULL DEFAULT 0,
    [OutputQty] float NOT NULL DEFAULT 0,
    [OutputUOMID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardPartsUsed] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [UsedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [PickedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [IssueNo] int NOT NULL DEFAULT 0,
    [MixName] nvarchar(255) NULL
)
GO

CREATE TABLE [VALLATRO_BatchCardPlan] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchPlanHeaderID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [TopMostMasterBatchID] bigint NOT NULL DEFAULT 0,
    [DependencyDepth] int NOT NULL DEFAULT 0,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [ShiftID] bigint NOT NULL DEFAULT 0,
    [BatchDateTime] datetime NULL,
    [ShiftStartDate] datetime NULL,
    [DurationHours] decimal(18,6) NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardProcLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [LineNumber] int NOT NULL DEFAULT 0,
    [LineTypeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [BlockText] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [CommentID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [EstimatedQty] float NOT NULL DEFAULT 0,
    [ProdAltUOMID] bigint NOT NULL DEFAULT 0,
    [SOHEstimatedQty] float NOT NULL DEFAULT 0,
    [SOHCompletedQty] float NOT NULL DEFAULT 0,
    [PickedQty] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_Procedure] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [DefaultEntry] int NOT NULL DEFAULT 0,
    [IssueNo] int NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [FGWarehouseID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [Hours] float NOT NULL DEFAULT 0,
    [OverheadHours] float NOT NULL DEFAULT 0,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_ProcedureHistory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProcedureID] bigint NOT NULL DEFAULT 0,
    [Action] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [LogWhen] datetime NULL
)
GO

CREATE TABLE [VALLATRO_ProcedureLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProcedureID] bigint NOT NULL DEFAULT 0,
    [LineNumber] int NOT NULL DEFAULT 0,
    [LineTypeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [BlockText] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [CommentID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_ProcedureFinProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProcedureID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [UnitsPerHour] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitsPerShift] decimal(18,6) NOT NULL DEFAULT 0,
    [NumberOfPersons] decimal(18,6) NOT NULL DEFAULT 0,
    [OverheadHours] decimal(18,6) NOT NULL DEFAULT 0,
    [LabourHours] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DebtorInvoiceFee] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [FeeType] int NOT NULL DEFAULT 0,
    [CalcType] int NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [EffectiveDate] datetime NULL
)
GO

CREATE TABLE [DebtorGLAccount] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DebtorSubcontractor] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DebtorDocumentFormat] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [ReportItemID] bigint NOT NULL DEFAULT 0,
    [PrintFormID] bigint NOT NULL DEFAULT 0,
    [EmailFormID] bigint NOT NULL DEFAULT 0,
    [DataWizardReportID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_PreInvoiceHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InvoiceRunID] bigint NOT NULL DEFAULT 0,
    [ConsolidateInv] int NOT NULL DEFAULT 0,
    [CustAddrID] bigint NOT NULL DEFAULT 0,
    [CustCode] nvarchar(255) NULL,
    [CustContact] nvarchar(255) NULL,
    [CustID] bigint NOT NULL DEFAULT 0,
    [CustName] nvarchar(255) NULL,
    [DateField1] datetime NULL,
    [DateField2] datetime NULL,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [NumField1] float NOT NULL DEFAULT 0,
    [NumField10] float NOT NULL DEFAULT 0,
    [NumField2] float NOT NULL DEFAULT 0,
    [NumField3] float NOT NULL DEFAULT 0,
    [NumField4] float NOT NULL DEFAULT 0,
    [NumField5] float NOT NULL DEFAULT 0,
    [NumField6] float NOT NULL DEFAULT 0,
    [NumField7] float NOT NULL DEFAULT 0,
    [NumField8] float NOT NULL DEFAULT 0,
    [NumField9] float NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL,
    [TextField5] nvarchar(255) NULL,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [TotalExtras] float NOT NULL DEFAULT 0,
    [TotalTax] float NOT NULL DEFAULT 0,
    [Type_InvCred] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_PreInvoiceLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Amount] float NOT NULL DEFAULT 0,
    [DateField1] datetime NULL,
    [DateField2] datetime NULL,
    [FlagField1] int NOT NULL DEFAULT 0,
    [FlagField2] int NOT NULL DEFAULT 0,
    [FlagField3] int NOT NULL DEFAULT 0,
    [LineID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [NumField1] float NOT NULL DEFAULT 0,
    [NumField10] float NOT NULL DEFAULT 0,
    [NumField2] float NOT NULL DEFAULT 0,
    [NumField3] float NOT NULL DEFAULT 0,
    [NumField4] float NOT NULL DEFAULT 0,
    [NumField5] float NOT NULL DEFAULT 0,
    [NumField6] float NOT NULL DEFAULT 0,
    [NumField7] float NOT NULL DEFAULT 0,
    [NumField8] float NOT NULL DEFAULT 0,
    [NumField9] float NOT NULL DEFAULT 0,
    [PreInvoiceHeaderID] bigint NOT NULL DEFAULT 0,
    [Qty] float NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL,
    [TextField10] nvarchar(255) NULL,
    [TextField11] nvarchar(255) NULL,
    [TextField12] nvarchar(255) NULL,
    [TextField13] nvarchar(255) NULL,
    [TextField14] nvarchar(255) NULL,
    [TextField15] nvarchar(255) NULL,
    [TextField2] nvarchar(255) NULL,
    [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL,
    [TextField5] nvarchar(255) NULL,
    [TextField6] nvarchar(255) NULL,
    [TextField7] nvarchar(255) NULL,
    [TextField8] nvarchar(255) NULL,
    [TextField9] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_PreInvoiceSublines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocumentLineID] bigint NOT NULL DEFAULT 0,
    [LineID] bigint NOT NULL DEFAULT 0,
    [NumField1] float NOT NULL DEFAULT 0,
    [NumField2] float NOT NULL DEFAULT 0,
    [NumField3] float NOT NULL DEFAULT 0,
    [NumField4] float NOT NULL DEFAULT 0,
    [NumField5] float NOT NULL DEFAULT 0,
    [NumField6] float NOT NULL DEFAULT 0,
    [NumField7] float NOT NULL DEFAULT 0,
    [PreInvoiceLineID] bigint NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL,
    [TextField2] nvarchar(255) NULL,
    [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL,
    [TextField5] nvarchar(255) NULL,
    [NumField8] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [UnavailableDates] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DateDayUnavail] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [UnavailReasonID] bigint NOT NULL DEFAULT 0,
    [TypeID] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [ReasonDesc] nvarchar(255) NOT NULL DEFAULT ''
)
GO

-- ---------------------------------------------------------------- E-mail and SMS (DBStructure; the server's e-mail and SMS tasks)

CREATE TABLE [Email] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmailTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceType] int NOT NULL DEFAULT 0,
    [EmailAddress] nvarchar(255) NULL,
    [IsDefault] int NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [EmailDocumentTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateForID] bigint NOT NULL DEFAULT 0,
    [TemplateName] nvarchar(100) NULL,
    [ReceiverEmailTypeID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [CreateByID] bigint NOT NULL DEFAULT 0,
    [CreateDate] datetime NULL,
    [Sender] nvarchar(255) NULL,
    [CC] nvarchar(max) NULL,
    [BCC] nvarchar(max) NULL,
    [ReplyTo] nvarchar(255) NULL,
    [Subject] nvarchar(255) NULL,
    [Note] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [Filename] nvarchar(255) NULL,
    [SenderEmailTypeID] bigint NOT NULL DEFAULT 0,
    [DefaultPath] nvarchar(255) NULL,
    [ShowSaveAsDialog] int NOT NULL DEFAULT 0,
    [TemplateUserID] bigint NOT NULL DEFAULT 0,
    [UseSender] int NOT NULL DEFAULT 0,
    [UseSenderCC] int NOT NULL DEFAULT 0,
    [UseSenderBCC] int NOT NULL DEFAULT 0,
    [SendAsOneEmail] int NOT NULL DEFAULT 0,
    [TemplateContent_RTF] varbinary(max) NULL,
    [TemplateContent_HTML] varbinary(max) NULL,
    [TemplateContent_TXT] varbinary(max) NULL,
    [SenderReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReceiverReferenceTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [EmailLogHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RunningNo] nvarchar(50) NULL,
    [RunningTypeID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [CreateByID] bigint NOT NULL DEFAULT 0,
    [CreateDate] datetime NULL,
    [Note] nvarchar(max) NULL,
    [EmailMessage] nvarchar(max) NULL,
    [EmailAndExportType] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [EmailLogLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HeaderID] bigint NOT NULL,
    [RefID] bigint NOT NULL DEFAULT 0,
    [Subject] nvarchar(255) NULL,
    [Sender] nvarchar(255) NULL,
    [CC] nvarchar(max) NULL,
    [BCC] nvarchar(max) NULL,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [ReplyTo] nvarchar(255) NULL,
    [RefNo] nvarchar(100) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [Emailbody] nvarchar(max) NULL,
    [NumField1] decimal(18,6) NULL, [NumField2] decimal(18,6) NULL, [NumField3] decimal(18,6) NULL,
    [TextField1] nvarchar(255) NULL, [TextField2] nvarchar(255) NULL, [TextField3] nvarchar(255) NULL,
    [GroupID] bigint NOT NULL DEFAULT 0,
    [GroupStatusID] bigint NOT NULL DEFAULT 0,
    [ScheduleTime] datetime NULL,
    [SendAsOneEmail] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [EmailLogLineAddress] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmailLogLineID] bigint NOT NULL,
    [EmailAddress] nvarchar(255) NULL,
    [StatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SMSTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateForID] bigint NOT NULL DEFAULT 0,
    [Message] nvarchar(max) NULL,
    [ReceiverTelephoneTypeID] bigint NOT NULL DEFAULT 0,
    [SMSSetupID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

-- ---------------------------------------------------------------- Server tasks: print requests, SMS log, journal sync, stored documents (DBStructure)

CREATE TABLE [PrintRequest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocumentID] bigint NOT NULL DEFAULT 0,
    [DocumentType] int NOT NULL DEFAULT 0,
    [RequestDate] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [PrinterID] bigint NOT NULL DEFAULT 0,
    [PrinterAreaID] bigint NOT NULL DEFAULT 0,
    [Copies] int NOT NULL DEFAULT 0,
    [DocumentLineID] bigint NOT NULL DEFAULT 0,
    [FromItemNo] int NOT NULL DEFAULT 0,
    [ToItemNo] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SMSLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocumentTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentID] bigint NOT NULL DEFAULT 0,
    [DocumentNo] nvarchar(255) NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [CreateByID] bigint NOT NULL DEFAULT 0,
    [CreateDate] datetime NULL,
    [Message] nvarchar(255) NULL,
    [ErrorMessage] nvarchar(255) NULL,
    [DocumentID_2] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SyncConfig] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ClassName] nvarchar(255) NULL,
    [SyncDirectionParamID] bigint NOT NULL DEFAULT 0,
    [SyncRequestDateTime] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastGetSyncDateTime] datetime NULL,
    [LastGetSyncGUID] nvarchar(50) NULL,
    [LastPostSyncDateTime] datetime NULL,
    [LastPostSyncGUID] nvarchar(50) NULL,
    [LastPostSyncID] bigint NOT NULL DEFAULT 0,
    [LastGetSyncID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [GUID] nvarchar(50) NULL,
    [ChunkSizeGET] int NOT NULL DEFAULT 0,
    [ChunkSizePOST] int NOT NULL DEFAULT 0,
    [WarehouseId] bigint NOT NULL DEFAULT 0,
    [UpdateDateTimeOffset] datetime NULL,
    [SyncInterval] decimal(18,6) NOT NULL DEFAULT 0,
    [SyncStatus] int NOT NULL DEFAULT 0,
    [LastSyncDateTime] datetime NULL,
    [LastSyncGUID] nvarchar(50) NULL
)
GO

CREATE TABLE [SyncConfigProcess] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SyncConfigId] bigint NOT NULL DEFAULT 0,
    [HostId] bigint NOT NULL DEFAULT 0,
    [RunModeId] bigint NOT NULL DEFAULT 0,
    [SequenceNo] int NOT NULL DEFAULT 0,
    [MethodName] nvarchar(255) NULL,
    [GUID] uniqueidentifier NOT NULL DEFAULT (NEWID()),
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [SyncLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SyncConfigID] bigint NOT NULL DEFAULT 0,
    [SyncDateTime] datetime NULL,
    [Result] bigint NOT NULL DEFAULT 0,
    [RecordsUpdated] bigint NOT NULL DEFAULT 0,
    [Message] nvarchar(255) NULL,
    [LastSyncDateTime] datetime NULL
)
GO

CREATE TABLE [SyncLogStatus] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ClassName] nvarchar(255) NULL,
    [SyncRequestDateTime] datetime NULL,
    [LastGetSyncDateTime] datetime NULL,
    [LastGetSyncGUID] nvarchar(50) NULL,
    [WarehouseID] int NOT NULL DEFAULT 0,
    [SyncStatus] int NOT NULL DEFAULT 0,
    [LastPostSyncDateTime] datetime NULL,
    [LastPostSyncGUID] nvarchar(50) NULL,
    [SyncConfigID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SyncFixScripts] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [SQLStatement] nvarchar(255) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastExecuted] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [GUID] nvarchar(50) NULL
)
GO

CREATE TABLE [DocumentStorage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(255) NULL,
    [Filename] nvarchar(255) NULL,
    [Filename_System] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [VersionNo] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

-- ---------------------------------------------------------------- Server sessions and queue (TalleRel, DBStructure clsServerQueue)

CREATE TABLE [ServerQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceTypeEnum] int NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ActionEnum] int NOT NULL DEFAULT 0,
    [LogWhen] datetime NULL,
    [NumberAttempts] int NOT NULL DEFAULT 0,
    [SuspendedFlag] int NOT NULL DEFAULT 0,
    [CurrentlyProcessing] int NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [PrinterAreaID] bigint NOT NULL DEFAULT 0,
    [LastError] nvarchar(max) NULL
)
GO

CREATE TABLE [LoggedInUser] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL,
    [IPAddress] nvarchar(50) NULL,
    [MachineName] nvarchar(100) NULL,
    [SessionName] nvarchar(100) NULL,
    [LoginTime] datetime NULL,
    [VersionNumber] nvarchar(50) NULL,
    [LicensingMode] int NOT NULL DEFAULT 0,
    [CreatedTime] datetime NULL DEFAULT (GETDATE())
)
GO

CREATE TABLE [RecordLock] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RefTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceDate] datetime NULL,
    [ReferenceID_2] bigint NOT NULL DEFAULT 0,
    [ReferenceID_3] bigint NOT NULL DEFAULT 0,
    [ReferenceID_4] bigint NOT NULL DEFAULT 0,
    [ReferenceID_5] bigint NOT NULL DEFAULT 0,
    [ReferenceCode] nvarchar(100) NULL,
    [WhenSet] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [SessionName] nvarchar(100) NULL,
    [IsDisconnected] int NOT NULL DEFAULT 0,
    [DisconnectedDate] datetime NULL
)
GO

-- ---------------------------------------------------------------- Seed rows

SET IDENTITY_INSERT [Language] ON
INSERT INTO [Language] ([ID], [Code], [Description], [CultureInfoName], [RTL]) VALUES (1, 'EN', 'English', 'en-AU', 0)
SET IDENTITY_INSERT [Language] OFF
GO

INSERT INTO [FormatType] ([Name]) VALUES ('Currency')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, '#,##0.00')
INSERT INTO [FormatType] ([Name]) VALUES ('CurrencySix')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, '#,##0.000000')
INSERT INTO [FormatType] ([Name]) VALUES ('Decimal')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, '#,##0.00')
INSERT INTO [FormatType] ([Name]) VALUES ('DecimalTwo')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, '0.00')
INSERT INTO [FormatType] ([Name]) VALUES ('Date_Short')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, 'dd/MM/yyyy')
INSERT INTO [FormatType] ([Name]) VALUES ('DATE_Medium')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, 'dd MMM yyyy')
INSERT INTO [FormatType] ([Name]) VALUES ('DATE_AndTime')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, 'dd/MM/yyyy HH:mm')
INSERT INTO [FormatType] ([Name]) VALUES ('Integer')
INSERT INTO [Format] ([FormatTypeID], [LanguageID], [FormatString]) VALUES (@@IDENTITY, 1, '#,##0')
GO

-- The first administrator: user name admin, password admin (change it after the first login).
-- PasswordHash is CommonLibrary.Encryption.HashText of "admin" & "ý" & "admin" (what VerifyPassword
-- checks), Password its Encrypt form, and the UserCategory row (which makes a super user) holds
-- Encrypt("admin"); all three were computed with CommonLibrary.Encryption("CommonLibrary.Encryption").
INSERT INTO [User] ([Username], [Name], [Password], [Active], [CreatedDateTime], [LastUpdatedDateTime], [DefaultLanguageID], [PasswordHash], [RestrictWarehouses])
VALUES ('admin', 'Administrator', 'BBKM9zAVz1oKMAv9cRG9qw==', 1, GETDATE(), GETDATE(), 1, '9ca7f4cd7e12d188dcc541b8af38e25e8273d1fddc5e3dfc738e64b07c365749', 0)
INSERT INTO [UserCategory] ([UserName], [Category]) VALUES ('O4mvcSIfFFbRnGHjhL8sTA==', 1)
INSERT INTO [SystemInfo] ([PasswordsUpdated], [PasswordsHashed]) VALUES (1, 1)
GO

-- Yes/No (clsYesNoVar finds each by NumField1), the rounding directions (enumRoundingDirection in
-- NumField1, for frmRounding), the country of language 1 (frmUser needs one for a new user) and
-- the record lock types that the security, promotion and preference screens look up (by NumField1
-- or by ID, both the eRecordLockType value), and the price-level preference group with its one
-- field MAX_PRICE_LEVEL (how many rows frmPriceLevel offers; an admin changes it in that group).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('YESNO', 'Yes', 'Yes', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('YESNO', 'No', 'No', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ROUNDING_DIRECTION', 'Up', 'Round up', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ROUNDING_DIRECTION', 'Down', 'Round down', 2)
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('COUNTRY', 'AU', 'Australia')
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'PRICE_LEVEL', 'Price levels')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [FlagField1], [FlagField2], [FlagField3], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'MAX_PRICE_LEVEL', 'Maximum number of price levels', [ID], '', 0, 0, 0, GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'PRICE_LEVEL'
INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [LastUpdated])
    SELECT [ID], 'MAX_PRICE_LEVEL', 10, GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'PRICE_LEVEL'
SET IDENTITY_INSERT [Param] ON
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (204, 'RECORD_LOCK_TYPE', '204', 'Promotion Price', 204)
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (228, 'RECORD_LOCK_TYPE', '228', 'User', 228)
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (229, 'RECORD_LOCK_TYPE', '229', 'User Group', 229)
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (230, 'RECORD_LOCK_TYPE', '230', 'Function Group', 230)
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (231, 'RECORD_LOCK_TYPE', '231', 'Function', 231)
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (265, 'RECORD_LOCK_TYPE', '265', 'Client Preferences', 265)
INSERT INTO [Param] ([ID], [Param], [Code], [Description], [NumField1]) VALUES (268, 'RECORD_LOCK_TYPE', '268', 'User Editable Client Preferences', 268)
SET IDENTITY_INSERT [Param] OFF
GO

-- The user preference group (USER) that frmUser, frmUserGroup and frmChangePassword read: each
-- field a Yes/No (DefaultID the YESNO row's ID; an admin turns one on in "Client Preferences",
-- group USER), all off, as the code takes a field it does not find. SHOW_WAREHOUSE_RESTRICTION
-- shows a user's warehouse restrictions on frmUser; SHOW_AUTHORISATION_LEVELS, SHOW_SECURITY_LEVEL
-- and SHOW_DEFAULT_LANGUAGE show those fields; USER_LINKEDTODRIVER hides the driver link and
-- USER_TOUCHSCREEN a user group's touch screen box; DO_NOT_POPULATE_PASSWORD keeps a user's
-- stored password from being written; ENFORCE_PASSWORD_STANDARD asks for a standard password.
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'USER', 'Users')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'SHOW_WAREHOUSE_RESTRICTION', 'Show warehouse restrictions', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'SHOW_AUTHORISATION_LEVELS', 'Show authorisation levels', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'SHOW_SECURITY_LEVEL', 'Show security level', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'SHOW_DEFAULT_LANGUAGE', 'Show default language', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'USER_LINKEDTODRIVER', 'Hide the link to a driver', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'USER_TOUCHSCREEN', 'Hide touch screen user groups', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'DO_NOT_POPULATE_PASSWORD', 'Do not store passwords', 'YESNO')
INSERT INTO [Param] ([Param], [Code], [Description], [TextField1]) VALUES ('CLIENT_PREFERENCES_FIELDS', 'ENFORCE_PASSWORD_STANDARD', 'Enforce the password standard', 'YESNO')
UPDATE [Param] SET [NumField1] = (SELECT [ID] FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'USER'), [FlagField1] = 0, [FlagField2] = 0, [FlagField3] = 0, [LastUpdated] = GETDATE()
    WHERE [Param] = 'CLIENT_PREFERENCES_FIELDS' AND [TextField1] = 'YESNO' AND [NumField1] IS NULL
INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [LastUpdated], [DefaultCode], [DefaultDesc])
    SELECT [F].[NumField1], [F].[Code], [NO].[ID], GETDATE(), [NO].[Code], [NO].[Description] FROM [Param] AS [F], [Param] AS [NO]
    WHERE [F].[Param] = 'CLIENT_PREFERENCES_FIELDS' AND [F].[NumField1] = (SELECT [ID] FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'USER')
    AND [NO].[Param] = 'YESNO' AND [NO].[NumField1] = 0
GO

-- The messages the security, pricing and preference screens show (Handler.MLMsg_Handler; %V1%, %V2% are the values the call passes).
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_1', 'The password and the confirmed password are not the same.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_2', 'The country entered was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_3', 'Please enter a user code.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_4', 'Please enter a password for the new user.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_6', 'No user is selected.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_7', 'This user code is already in use.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_8', 'Please select a country.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_9', 'This driver is already linked to user %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_10', 'The user code has changed: please enter a new password.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_11', 'Please select at least one warehouse, or untick Restrict Warehouses.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_12', 'The default warehouse must be one of the user''s warehouses.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_13', 'You may not change a user with access to warehouses you are not allowed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_14', 'You are restricted to warehouses, so the user must be too.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUser_15', 'The password must be at least 6 characters with a letter and a digit.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmChangePassword_1', 'Your password has been changed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmChangePassword_2', 'The old password is not correct.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmChangePassword_3', 'The new password and the confirmed password are not the same.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUserGroup_1', 'Please enter a group code.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUserGroup_2', 'No user group is selected.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUserGroup_3', 'These groups use touch screen access: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUserGroup_7', 'This user group code is already in use.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmUerGroup_01', 'The changes to this user group are not saved. Close it without saving them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunctionGroup_1', 'Please enter a group name.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunctionGroup_2', 'No function group is selected.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunctionGroup_7', 'This function group name is already in use.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunctionGroup_8', 'The changes to this function group are not saved. Close it without saving them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunction_1', 'Please select a function first.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunction_2', 'This function has sub-functions. Remove it and all of them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmFunction_3', 'The functions have been saved.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdEmptyInvalid', '%V1% must not be empty.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdRecordLocked', 'This record is being edited by %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdNotLockedError', 'This record is no longer locked for you: it was not saved.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('PasswordsUpdateError', 'The passwords could not be updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSecurity_ParentNotFound', 'The parent menu item %V1% was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdSaved', 'The record has been saved.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdInvalidDuplicate', '%V1% already exists.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdInvalidRange', '%V1% is out of range.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdInvalidValue', '%V1% is not a valid value.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdNotNumeric', '%V1% must be a number.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdNumberInvalid', 'The number is outside the allowed range.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmBulkPricing_3', 'Delete the %V1% selected pricing record(s)?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPriceLevel_1', 'The price levels must be numbered in sequence, without gaps.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPricingMethodPriority_1', 'The priorities must be numbered in sequence, without gaps.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPricingMethodPriority_2', 'Each pricing method may be given only one priority.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductPriceLevels_1', 'Please select at least one price level.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductPriceLevels_2', 'Apply the percentage to every row of the grid?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductPriceLevels_3', 'Save the prices of %V1% row(s) effective %V2%?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductPriceLevels_4', 'The rounding table is not complete: please set up rounding first.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPromotionPrice_2', 'A line holds only one of customer, customer group or delivery run.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPromotionPrice_5', 'A line holds either a product or a product group, not both.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPromotionPrice_6', 'The alternative items entered will be removed. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPromotionPrice_12', 'A product style cannot be given on a line that already has a product or a product group.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmRounding_1', 'Please choose a rounding direction for every digit.')
GO

-- The status and type lists that DBStructure looks up by their enum value (clsParamVar.GetID / GetEnum
-- search NumField1, the list's enum column): each member of the list's enum, its number in
-- NumField1 and in Code; and the rows that lists above and below lack (customer order statuses,
-- record lock types), found by NumField1 alone.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_STATUS', '2', 'Receipted', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_STATUS', '3', 'Cancelled', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_STATUS', '4', 'Part received', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_STATUS', '5', 'Exception', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_STATUS', '6', 'On hold', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '2', 'Priced', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '3', 'Ready to invoice', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '4', 'Pre invoice', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '5', 'Invoiced', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '6', 'Cancelled', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '7', 'Processed', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_ORDER_FIN_STATUS', '8', 'Non invoiceable', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '-1', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '0', 'Entered', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '1', 'Priced', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '2', 'Quoted', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '3', 'Ready', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '4', 'Pre invoice', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '5', 'Invoiced', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_FIN_STATUS', '6', 'Completed', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '2', 'Confirmed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '3', 'Pick job generated', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '4', 'Part picked', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '5', 'Picked', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '6', 'Despatched', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '7', 'Delivered', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '8', 'Cancelled', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '9', 'Forecast', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_PHYSICAL_STATUS', '10', 'In transit', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '0', 'Purchase', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '1', 'Available', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '2', 'Reserved', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '3', 'Unavailable', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '4', 'Repair', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '6', 'Stolen', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '8', 'Retired', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '9', 'Sold', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('VEHICLE_STATUS', '12', 'On road', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '-1', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '2', 'Scheduled', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '3', 'In progress', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '4', 'On hold', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '5', 'Completed', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '6', 'Forecast', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '-1', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '1', 'Forecast', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '2', 'Scheduled', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '3', 'In progress', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '4', 'Completed', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '6', 'Proposed', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MASTER_BATCH_STATUS', '7', 'Forecast proposed', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_STATUS', '2', 'Receipted', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_STATUS', '3', 'Cancelled', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_STATUS', '4', 'Authorised', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_STATUS', '5', 'Forecast', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_STATUS', '6', 'Part received', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '1', 'Stock order', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '2', 'Sundry order', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '3', 'Lab test', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '4', 'Works', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '5', 'Repair', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '6', 'Special', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '7', 'Indirect materials', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '8', 'Indirect special', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '9', 'Indent', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_TYPE', '10', 'Stock transfer', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '0', 'Unknown', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '1', 'Pallet', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '2', 'Kilogram', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '3', 'Litres', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '4', 'Cubic', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '5', 'Gram', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '6', 'Milligram', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '7', 'Kilo joule', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '8', 'Metres', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '9', 'Square metres', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '10', 'Pallet spaces', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '11', 'Half pallet', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '12', 'Line', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '13', 'Count', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '14', 'Kilolitres', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '15', 'Tonne', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('UOM_TYPE', '16', 'IBC', 16)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '1', 'Receipt', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '2', 'Dispatch', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '3', 'Storage', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '4', 'Transit', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '5', 'Work in progress', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '6', 'Cross dock', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('WMS_BIN_LOCATION_TYPE', '7', 'Drop ship', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '0', 'Unknown', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '1', 'Date confirmed', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '2', 'Expecting return call', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '3', 'Message left', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '4', 'Call again today', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '5', 'Call again tomorrow', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '6', 'Call again next week', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '9', 'Do not deliver', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '10', 'Details sent by email', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '11', 'Details sent by SMS', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '99', 'Unreachable', 99)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '1', 'Initial', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '2', 'Vehicle reading', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '3', 'Fuel transaction', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '4', 'Manifest', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '5', 'Job start', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '6', 'Job end', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '7', 'Tyre inspection', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '8', 'Tyre on', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '9', 'Tyre off', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '10', 'Sales order', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '11', 'Odometer install', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '12', 'Odometer retire', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('ODOMETER_READ_TYPE', '13', 'Import', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '1', 'Onto manifest', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '3', 'Into depot', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '4', 'Audit scan', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '5', 'Inbound scan', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '6', 'Delivery', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '7', 'Remove', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '8', 'Not delivered', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '9', 'Picked up', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '10', 'Not picked up', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '11', 'On board for delivery', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '12', 'Cust despatch', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '13', 'Consignment note scan', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '14', 'Onto transport package', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BARCODE_SCAN_ACTION', '15', 'Remove from transport package', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '1', 'POS screen', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '2', 'POS group', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '3', 'POS product', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '4', 'POS function', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '5', 'POS product group', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '6', 'POS grid', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '7', 'POS label', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '8', 'POS image', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '9', 'POS textbox', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('POS_ATTRIBUTE_REFERENCE', '10', 'POS tree list', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_SOURCE', '1', 'Exe', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_SOURCE', '2', 'Server', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_SOURCE', '3', 'Web', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_SOURCE', '4', 'Web api', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_SOURCE', '5', 'Mobility', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_ACTION', '1', 'Entry', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_ACTION', '2', 'Add consignment', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_ACTION', '3', 'Remove consignment', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_AUDIT_ACTION', '4', 'Deconstruct', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PALLET_TRACK_REFERENCE_TYPE', '1', 'Sales order', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PALLET_TRACK_REFERENCE_TYPE', '2', 'Purchase order', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '1', 'Items', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '2', 'Pallets', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '3', 'Cubic', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '4', 'Weight', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '5', 'Height', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '6', 'Length', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('FREIGHT_DIMENSION_TYPE', '7', 'Width', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '15', 'Open original', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '19', 'Allocated', 19)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '20', 'Partially allocated', 20)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '21', 'Import deferred', 21)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '22', 'Picking', 22)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '23', 'Awaiting picking', 23)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '24', 'Awaiting transfer', 24)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '26', 'Picked auto complete', 26)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '29', 'Completed', 29)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '30', 'Started', 30)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', '33', 'Ready to despatch', 33)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '2', 'Priced', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '3', 'Ready to invoice', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '4', 'Pre-invoice', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '5', 'Invoiced', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '6', 'Cancelled', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '7', 'Processed', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '8', 'Non-invoiceable', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '9', 'In accounts', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_FINANCIAL_STATUS', '10', 'Posted', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '1', 'Available', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '2', 'Used', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '3', 'Void', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '4', 'Reserved', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '5', 'Deconstructed', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '6', 'Cancelled', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PACKAGE_NUMBER_STATUS', '7', 'Tracked', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '1', 'Consignment', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '7', 'Manifest', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '9', 'Sender receiver', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '33', 'Customer order', 33)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '59', 'Stock order', 59)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '91', 'Sales order', 91)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '95', 'Work centre', 95)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '105', 'Batch card', 105)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '155', 'Master batch', 155)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '177', 'Work centre scheduling', 177)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '246', 'Purchase order cost update', 246)
GO

-- Pricing (frmPricing, frmPricing_Listing and the pricing classes). The pricing table types
-- (enumPricingTableType in Code and NumField1; TextField5 its description) that a PRICING_TABLE
-- row names in its NumField1 (the customer and subcontractor types are seeded with the transport
-- pricing codes below), the maximum value types of a price (enumMaximumValueType in NumField1;
-- TextField1 the text the listing shows at the maximum), the pricing types that title the pricing
-- listing (enumPricingType in Code), one priority per pricing method (EnumPricingMethodPriority
-- in EnumID), the default tax and the pricing preferences users may set (group PRICING, both No).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '2', 'Creditor', 2, 'Creditor')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '3', 'Charge zone', 3, 'Charge zone')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '4', 'From depot', 4, 'From depot')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '5', 'To depot', 5, 'To depot')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '7', 'Sender area', 7, 'Sender area')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '8', 'Receiver area', 8, 'Receiver area')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '9', 'From zone', 9, 'From zone')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '10', 'To zone', 10, 'To zone')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '11', 'Product', 11, 'Product')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '12', 'Freight type', 12, 'Freight type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '13', 'Transport mode', 13, 'Transport mode')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '23', 'Sender', 23, 'Sender')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '24', 'Receiver', 24, 'Receiver')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '25', 'Customer group', 25, 'Customer group')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '14', 'Calculation method', 14, 'Calculation method')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '15', 'Reciprocal pricing', 15, 'Reciprocal pricing')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '16', 'Flat or cumulative', 16, 'Flat or cumulative')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '26', 'Value adding type', 26, 'Value adding type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '17', 'Principal', 17, 'Principal')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '19', 'Sub contractor zone', 19, 'Sub contractor zone')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '20', 'Bin location type', 20, 'Bin location type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '21', 'Product group', 21, 'Product group')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '22', 'Package type', 22, 'Package type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '27', 'Fuel price range', 27, 'Fuel price range')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '28', 'Driver', 28, 'Driver')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '29', 'Warehouse', 29, 'Warehouse')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '30', 'Delivery condition', 30, 'Delivery condition')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '31', 'Inventory product', 31, 'Inventory product')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '32', 'Unit of measure', 32, 'Unit of measure')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '49', 'Product style', 49, 'Product style')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '33', 'Charge item', 33, 'Charge item')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '34', 'Carrier', 34, 'Carrier')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '35', 'Route code', 35, 'Route code')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '36', 'Load type', 36, 'Load type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '37', 'Vehicle type', 37, 'Vehicle type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '38', 'Service code', 38, 'Service code')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '39', 'Total cubic range', 39, 'Total cubic range')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '40', 'Charge type', 40, 'Charge type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '41', 'Product type', 41, 'Product type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '42', 'Total item range', 42, 'Total item range')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '43', 'Bin class', 43, 'Bin class')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '44', 'Pricing group', 44, 'Pricing group')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '45', 'Sales group', 45, 'Sales group')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '46', 'Subcontractor charge account', 46, 'Subcontractor charge account')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '47', 'Micro lab test', 47, 'Micro lab test')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '48', 'Delivery zone', 48, 'Delivery zone')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '50', 'Incoterms', 50, 'Incoterms')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '51', 'Sales order extra charge', 51, 'Sales order extra charge')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '52', 'Extra charge', 52, 'Extra charge')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '53', 'Oversize dimension', 53, 'Oversize dimension')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '54', 'Pallet type', 54, 'Pallet type')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('PRICING_MAX_VALUE_TYPE', 'INFINITE', 'No maximum', 0, '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('PRICING_MAX_VALUE_TYPE', 'LIMITED', 'Limited to a maximum', 1, 'Maximum')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('PRICING_MAX_VALUE_TYPE', 'CAPPED', 'Capped at a maximum', 2, 'Cap')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '0', 'Transport Pricing', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '1', 'Warehouse Pricing', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '2', 'Volume Pricing', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '3', 'Customer Pricing', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '8', 'Customer Retail Pricing', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '9', 'Supplier Product Pricing', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '10', 'Cost Plus Pricing', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '11', 'Lab Test Pricing', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '12', 'Service Fees', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '100', 'Transport Costing', 100)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '101', 'Warehouse Costing', 101)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PRICINGCODE_TYPE', '102', 'Inventory Costing', 102)
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('LIST_PRICE', 'List price', 1, 0, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('PRICE_LEVEL', 'Product price level', 2, 1, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('CUSTOMER_PRICE', 'Customer price', 3, 2, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('SPECIAL_PRICE', 'Special price', 4, 3, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('VOLUME_PRICE', 'Volume price', 5, 4, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('CUST_DISC_VOL', 'Customer discount volume', 6, 5, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('CUST_PROD_VOL', 'Customer product pricing volume', 7, 6, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('PGROUP_DISC_VOL', 'Pricing group discount volume', 8, 7, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('PGROUP_PRICE_VOL', 'Pricing group price volume', 9, 8, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('COST_PLUS_VOL', 'Cost plus price volume', 10, 9, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('CUST_DISC_AREA_VOL', 'Customer discount area volume', 11, 10, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('CUST_PROD_AREA_VOL', 'Customer product pricing area volume', 12, 11, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('PGRP_DISC_AREA_VOL', 'Pricing group discount area volume', 13, 12, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('PGRP_PRICE_AREA_VOL', 'Pricing group price area volume', 14, 13, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('GROUP_SPECIAL_PRICE', 'Group special price', 15, 14, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('GROUP_PCT_DISCOUNT', 'Group percentage discount', 16, 15, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('PROMOTION_PRICE', 'Promotion price', 17, 16, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('SALES_ORDER_LINE', 'Sales order line price', 18, 17, GETDATE())
INSERT INTO [PricingMethodPriority] ([Code], [Description], [Priority], [EnumID], [LastUpdated]) VALUES ('MANUAL_DISCOUNT', 'Manual discount', 19, 18, GETDATE())
-- The default tax that prices including tax are worked out with (clsTax: the BAS_DEFAULT_TAX row
-- of code BAS_GST, FlagField1 1, names the TAX row in NumField1; NumField1 of that is its rate).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TAX', 'GST', 'Goods and services tax', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [FlagField1]) SELECT 'BAS_DEFAULT_TAX', 'BAS_GST', 'Default tax', [ID], 1 FROM [Param] WHERE [Param] = 'TAX' AND [Code] = 'GST'
INSERT INTO [Param] ([Param], [Code], [Description]) VALUES ('CLIENT_PREFERENCES_GROUPNAME', 'PRICING', 'Pricing')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [FlagField1], [FlagField2], [FlagField3], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'SHOW_PRICING_COMMENTS', 'Show the comments of a price', [ID], 'YESNO', 1, 1, 1, GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'PRICING'
INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [LastUpdated])
    SELECT G.[ID], 'SHOW_PRICING_COMMENTS', N.[ID], GETDATE() FROM [Param] AS G, [Param] AS N WHERE G.[Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND G.[Code] = 'PRICING' AND N.[Param] = 'YESNO' AND N.[Code] = 'No'
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1], [FlagField1], [FlagField2], [FlagField3], [LastUpdated])
    SELECT 'CLIENT_PREFERENCES_FIELDS', 'SHOW_PRICES_INCLUDING_GST', 'Show price level prices including tax', [ID], 'YESNO', 1, 1, 1, GETDATE() FROM [Param] WHERE [Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND [Code] = 'PRICING'
INSERT INTO [ClientPreferences] ([GroupNameID], [FieldName], [DefaultID], [LastUpdated])
    SELECT G.[ID], 'SHOW_PRICES_INCLUDING_GST', N.[ID], GETDATE() FROM [Param] AS G, [Param] AS N WHERE G.[Param] = 'CLIENT_PREFERENCES_GROUPNAME' AND G.[Code] = 'PRICING' AND N.[Param] = 'YESNO' AND N.[Code] = 'No'
GO

-- The status and type lists the warehouse, manufacturing, sales and purchase order, cash receipt,
-- chassis, CRM, transport package and GS1 barcode classes look up by their enum value that the
-- lists above lack: each member of the list's enum, its number in NumField1 and in Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', '1', 'Pick slip printed', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', '2', 'Issued', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', '3', 'Cancelled', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', '4', 'In progress', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', '5', 'Complete', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PUT_AWAY_STATUS', '6', 'Not started', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCKTAKE_STATUS', '0', 'Generated', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCKTAKE_STATUS', '1', 'Count sheet printed', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCKTAKE_STATUS', '2', 'Count completed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCKTAKE_STATUS', '3', 'Entry completed', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCKTAKE_STATUS', '4', 'Updated', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCKTAKE_STATUS', '99', 'Cancelled', 99)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '7', 'Component allocating', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '8', 'Waiting for components', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '9', 'Part picked', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '10', 'Component in progress', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_JOB_STATUS', '11', 'Part complete', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_PICK_JOB_STATUS', '1', 'Pick generated', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_PICK_JOB_STATUS', '2', 'Issued', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_PICK_JOB_STATUS', '3', 'Work in progress', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MFG_PICK_JOB_STATUS', '4', 'Printed and saved', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_MOVEMENT_STATUS', '0', 'Entered', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_MOVEMENT_STATUS', '1', 'Pick generated', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_MOVEMENT_STATUS', '2', 'Despatched', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('STOCK_MOVEMENT_STATUS', '3', 'Part picked', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '2', 'Priced', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '3', 'Ready to invoice', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '4', 'Pre-invoice', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '5', 'Invoiced', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '6', 'Cancelled', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '7', 'Accepted', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '8', 'Non-invoiceable', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SALES_ORDER_FINANCIAL_STATUS', '9', 'On consignment', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '1', 'At depot', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '2', 'Manifested', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '3', 'In transit', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '4', 'Deconstructed', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '5', 'Delivered', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '6', 'Out for delivery', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '7', 'Not actually delivered', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '8', 'Open', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '9', 'Empty', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '10', 'Closed', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '11', 'Collected', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '12', 'Ready for collection', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '13', 'Staged', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRANSPORT_PACKAGE_STATUS', '14', 'Allocated to manifest', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '1', 'Product code', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '2', 'Serial / batch', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '3', 'Use by date', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '4', 'Pallet barcode', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '5', 'Product barcode', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '6', 'Quantity', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FIELD', '7', 'Manufacture date', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DATA_TYPE', '1', 'String', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DATA_TYPE', '2', 'Date', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DATA_TYPE', '3', 'Number', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', '2', 'Priced', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', '3', 'Ready to invoice', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', '4', 'Pre-invoice', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', '5', 'Invoiced', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_ORDER_FIN_STATUS', '6', 'Cancelled', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_COST_UPDATE_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_COST_UPDATE_STATUS', '2', 'Updated', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PURCHASE_COST_UPDATE_STATUS', '3', 'Cancelled', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CASH_RECEIPT_STATUS', '0', 'Entered', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CASH_RECEIPT_STATUS', '1', 'Corrected', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CASH_RECEIPT_STATUS', '2', 'Correcting', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '1', 'Credit note', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '2', 'Invoice', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '3', 'In stock', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '4', 'Consignment', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '5', 'On order', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '6', 'Production', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '7', 'Repair', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '8', 'Scrapped', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '9', 'Returned', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CHASSIS_STATUS', '10', 'Void', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CRM_STATUS', '0', 'Open', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CRM_STATUS', '1', 'Closed', 1)
GO

-- ---------------------------------------------------------------- Grid configurations of the listings and grids
-- A listing (AdvancedSearch.Listing) reads the rows named by its form's Name: column 0 is the ID
-- it hands back, column 1 the code. Its filter is put around the query, so the columns it names
-- (Active, RestrictWarehouses, DefaultID, ...) are in the query's result. %NAME% markers take the
-- screen's SQLVariables. A ColWidth of 0 hides a column. The listbox form of a listing shares its rows.

INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmUserListing',
 'SELECT [User].[ID], [User].[Username], [User].[Name], [User].[Email], [User].[MobilePhone], CASE WHEN [User].[PDAUserFlag] = 1 THEN ''Yes'' ELSE ''No'' END AS [PDAUserCode], [User].[Active], [User].[RestrictWarehouses] FROM [User]',
 '[Username]', 'User')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserListing', 'ID', 'ID', 0, 0)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserListing', 'Username', 'Username', 1, 120)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserListing', 'Name', 'Name', 2, 200)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserListing', 'Email', 'Email', 3, 200)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserListing', 'MobilePhone', 'Mobile', 4, 100)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserListing', 'PDAUserCode', 'PDA User', 5, 70)

INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmUserGroupListing',
 'SELECT [UserGroup].[ID], [UserGroup].[Code], [UserGroup].[Description], [UserGroup].[Active] FROM [UserGroup]', '[Code]', 'User Group')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserGroupListing', 'ID', 'ID', 0, 0)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserGroupListing', 'Code', 'Code', 1, 120)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmUserGroupListing', 'Description', 'Description', 2, 300)

INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmFunctionGroupListing',
 'SELECT [FunctionGroup].[ID], [FunctionGroup].[Code], [FunctionGroup].[Description], [FunctionGroup].[Active] FROM [FunctionGroup] WHERE [FunctionGroup].[IsWebGroup] = 0', '[Code]', 'Function Group')
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmWebFunctionGroupListing',
 'SELECT [FunctionGroup].[ID], [FunctionGroup].[Code], [FunctionGroup].[Description], [FunctionGroup].[Active] FROM [FunctionGroup] WHERE [FunctionGroup].[IsWebGroup] = 1', '[Code]', 'Web Function Group')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionGroupListing', 'ID', 'ID', 0, 0)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionGroupListing', 'Code', 'Code', 1, 120)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionGroupListing', 'Description', 'Description', 2, 300)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) SELECT 'frmWebFunctionGroupListing', [DBFieldName], [HeaderText], [Position], [ColWidth] FROM [GridInfo] WHERE [Name] = 'frmFunctionGroupListing'

INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmFunctionListing',
 'SELECT * FROM (SELECT [Function].[ID], [Function].[Code], [Function].[Description], ISNULL([Parent].[Code], '''') AS [ParentCode], [Function].[Type], [Function].[SortingPosition] FROM [Function] LEFT JOIN [Function] AS [Parent] ON [Parent].[ID] = [Function].[ParentID]) AS [Functions]',
 '[Code]', 'Function')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionListing', 'ID', 'ID', 0, 0)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionListing', 'Code', 'Code', 1, 180)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionListing', 'Description', 'Description', 2, 250)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmFunctionListing', 'ParentCode', 'Parent', 3, 150)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [Alignment]) VALUES ('frmFunctionListing', 'Type', 'Type', 4, 50, 1)

INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmProductPriceLevelsListing',
 'SELECT * FROM (SELECT [PriceLevel].[ID], [PriceLevel].[Code], [PriceLevel].[Description], [ProductPriceLevel].[Price], [ProductPriceLevel].[Price] * (100 + ISNULL([Tax].[NumField1], 0)) / 100 AS [PriceIncGST], [ProductPriceLevel].[EffectiveDate], [ProductPriceLevel].[ProductID], [ProductPriceLevel].[UOMID], [ProductPriceLevel].[ID] AS [ProductPriceLevelID] FROM [ProductPriceLevel] INNER JOIN [PriceLevel] ON [PriceLevel].[ID] = [ProductPriceLevel].[PriceLevelID] LEFT JOIN [Product] ON [Product].[ID] = [ProductPriceLevel].[ProductID] LEFT JOIN [Param] AS [Tax] ON [Tax].[ID] = CASE WHEN [Product].[TaxRateID] > 0 THEN [Product].[TaxRateID] ELSE (SELECT [NumField1] FROM [Param] WHERE [Param] = ''BAS_DEFAULT_TAX'' AND [FlagField1] = 1) END) AS [ProductPriceLevels] %GenerateWhere%',
 '[Code]', 'Product Price Levels')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmProductPriceLevelsListing', 'ID', 'ID', 0, 0)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmProductPriceLevelsListing', 'Code', 'Price Level', 1, 100)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmProductPriceLevelsListing', 'Description', 'Description', 2, 200)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment]) VALUES ('frmProductPriceLevelsListing', 'Price', 'Price', '#,##0.00####', 3, 90, 1)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment]) VALUES ('frmProductPriceLevelsListing', 'PriceIncGST', 'Price inc. GST', '#,##0.00####', 4, 90, 1)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth]) VALUES ('frmProductPriceLevelsListing', 'EffectiveDate', 'Effective Date', 'dd/MM/yyyy', 5, 90)

INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title]) VALUES ('frmClientPrefValuesListing',
 'SELECT [CP].[ID], [CP].[FieldName], ISNULL([GRP].[Code], '''') AS [GroupNameCode], ISNULL([P].[Description], '''') AS [Description], [CP].[DefaultID], [CP].[DefaultCode], [CP].[DefaultDesc], [CP].[Hide], [CP].[Mandatory] FROM [ClientPreferences] AS [CP] LEFT JOIN [Param] AS [P] ON [P].[Param] = ''CLIENT_PREFERENCES_FIELDS'' AND [P].[Code] = [CP].[FieldName] LEFT JOIN [Param] AS [GRP] ON [GRP].[Param] = ''CLIENT_PREFERENCES_GROUPNAME'' AND [GRP].[ID] = [CP].[GroupNameID]',
 '[GroupNameCode], [FieldName]', 'Client Pref Values')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmClientPrefValuesListing', 'ID', 'ID', 0, 0)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmClientPrefValuesListing', 'FieldName', 'Preference', 1, 200)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmClientPrefValuesListing', 'GroupNameCode', 'Group', 2, 120)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmClientPrefValuesListing', 'Description', 'Description', 3, 250)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmClientPrefValuesListing', 'DefaultCode', 'Value', 4, 120)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('frmClientPrefValuesListing', 'DefaultDesc', 'Value Description', 5, 200)
GO

-- The listbox forms of the listings above.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By], [Title])
 SELECT REPLACE([Name], 'Listing', 'Listbox'), [SQL_Statement], [Order_By], [Title] FROM [SQL_Statements] WHERE [Name] LIKE 'frm%Listing'
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment])
 SELECT REPLACE([Name], 'Listing', 'Listbox'), [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment] FROM [GridInfo] WHERE [Name] LIKE 'frm%Listing'
GO

-- frmUser's warehouse restrictions (%UserID% is the user shown; a new line has WarehouseID 0).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdUserWarehouse',
 'SELECT [UserWarehouse].[ID], [UserWarehouse].[UserID], [UserWarehouse].[WarehouseID], [UserWarehouse].[WarehouseID] AS [OrigWarehouseID], [WMS_Warehouse].[Code] AS [WarehouseCode], [WMS_Warehouse].[Description] AS [WarehouseDesc] FROM [UserWarehouse] LEFT JOIN [WMS_Warehouse] ON [WMS_Warehouse].[ID] = [UserWarehouse].[WarehouseID] WHERE [UserWarehouse].[UserID] = %UserID%',
 '[WarehouseCode]')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdUserWarehouse', 'WarehouseCode', 'Warehouse', 0, 90)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [ReadonlyFlag]) VALUES ('grdUserWarehouse', 'WarehouseDesc', 'Description', 1, 180, 1)

-- frmProductPriceLevels' price level selection: Level is the level's place (from 1) among the
-- active levels in the order clsPriceLevel.GetPriceLevels gives them.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdProductPriceLevelSelection',
 'SELECT 0 AS [Selected], (SELECT COUNT(*) FROM [PriceLevel] AS [Before] WHERE [Before].[Active] = 1 AND ([Before].[DiscountLevel] < [PriceLevel].[DiscountLevel] OR ([Before].[DiscountLevel] = [PriceLevel].[DiscountLevel] AND [Before].[ID] <= [PriceLevel].[ID]))) AS [Level], [PriceLevel].[ID], [PriceLevel].[Code], [PriceLevel].[Description], [PriceLevel].[DiscountLevel], [PriceLevel].[DefaultDiscount], [PriceLevel].[MarkUpPercent], [PriceLevel].[MarkUpPercent] AS [OriginalMarkup] FROM [PriceLevel] WHERE [PriceLevel].[Active] = 1',
 '[DiscountLevel], [ID]')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdProductPriceLevelSelection', 'Selected', 'Select', 0, 45)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [ReadonlyFlag]) VALUES ('grdProductPriceLevelSelection', 'Code', 'Price Level', 1, 90, 1)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth], [ReadonlyFlag]) VALUES ('grdProductPriceLevelSelection', 'Description', 'Description', 2, 150, 1)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment], [ReadonlyFlag]) VALUES ('grdProductPriceLevelSelection', 'DefaultDiscount', 'Discount %', '0.00', 3, 70, 1, 1)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth], [Alignment], [ReadonlyFlag]) VALUES ('grdProductPriceLevelSelection', 'MarkUpPercent', 'Mark Up %', '0.00', 4, 70, 1, 1)

-- The change log of a pricing header (clsPricingAuditLog.SetGrid / RefreshGridData fill %OuterWhere%).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdPricingAuditLog_Listing',
 'SELECT * FROM (SELECT [PricingAuditLog].[ID], [PricingAuditLog].[PricingHeaderID], [PricingAuditLog].[PricingCodeID], [PricingAuditLog].[EffectiveDate], [PricingAuditLog].[UserID], [PricingAuditLog].[ChangeDate], [PricingAuditLog].[SourceIPAddress], [PricingAuditLog].[SourcePCName], [PricingAuditLog].[LangID], [PricingAuditLog].[Description], [User].[Username] AS [UserName] FROM [PricingAuditLog] LEFT JOIN [User] ON [User].[ID] = [PricingAuditLog].[UserID]) AS [PricingAuditLog] %OuterWhere%',
 '[ChangeDate] DESC')
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth]) VALUES ('grdPricingAuditLog_Listing', 'ChangeDate', 'Changed', 'dd/MM/yyyy HH:mm', 0, 110)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdPricingAuditLog_Listing', 'UserName', 'User', 1, 90)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Format], [Position], [ColWidth]) VALUES ('grdPricingAuditLog_Listing', 'EffectiveDate', 'Effective Date', 'dd/MM/yyyy', 2, 90)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdPricingAuditLog_Listing', 'Description', 'Change', 3, 300)
INSERT INTO [GridInfo] ([Name], [DBFieldName], [HeaderText], [Position], [ColWidth]) VALUES ('grdPricingAuditLog_Listing', 'SourcePCName', 'Computer', 4, 100)
GO

-- Client general ledger control accounts (ClientSpecificInterface.clsGeneralLedger): one row a
-- control account, by Code (TRADE_DEBTOR, TRADE_CREDITOR, CREDITOR_TAX, CREDITOR_DISC,
-- CREDITOR_SERVICE, FOREIGN_CURRENCY_ROUNDING with KeyID 0; TRADE_DEBTOR_CUSTGROUP,
-- TRADE_CREDITOR_CREDGROUP by group, TRADE_DEBTOR_FOREIGN, TRADE_CREDITOR_FOREIGN by currency,
-- SALES_LOCATION by depot, ACCUMULATED_DEPRECIATION by asset category, each ID in KeyID).
-- The creditor invoice distribution lines leave out the trade creditor line by these.
CREATE TABLE [FMS_GL_ControlAccount] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(100) NOT NULL,
    [KeyID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorInvoiceDist] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorInvoiceID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [ForeignAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxInclAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

-- The texts of the message keys that the screens of DBStructure and BrataTec, and the classes they call, show
-- (MLMsg_Handler, GetMLMessage); %V1%, %V2%, ... are the values each caller hands in.
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsArchiveTable_1', 'Table %V1% cannot be archived: it could not be read (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsArchiveTable_2', 'Table %V1% cannot be archived: its parent table could not be read (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_2', 'No consignments need to be auto-manifested.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_3', '%V1% pickup run(s) and %V2% delivery run(s) can be manifested.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_4', '%V1% delivery run(s) can be manifested.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_5', '%V1% pickup run(s) can be manifested.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_7', '%V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_1', '%V1% %V2% Create the manifests now?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_9', 'Consignment %V1% was added to the manifest.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBankDepositPrint_1', 'Record these receipts as a bank deposit?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBankDepositPrint_2', 'Bank deposit %V1% has been recorded.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchCard_12', 'Work centre %V1% makes batches of exactly %V2% %V3%: the quantity of %V4% is not a multiple of it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchCard_13', 'Work centre %V1% makes batches of at least %V2% %V3%: the quantity of %V4% is below it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPlanMoveScheduledItems_13', 'A work centre is being scheduled by %V1% (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPlanMoveScheduledItems_14', 'A work centre is being edited by %V1% (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPlanMoveScheduledItems_2', 'The batch card is being edited by %V2% (%V1%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPlanMoveScheduledItems_1', 'The master batch is being edited by %V2% (%V1%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ValidateBinLocation_1', 'Bin %V1% does not take the dangerous goods class of product %V2% (%V3%). Use it anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ValidateBinLocation_2', 'Bin %V1% does not take the dangerous goods class of product %V2% (%V3%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ValidateBinLocation_3', 'Bin %V1% is not set up for poisons such as product %V2%. Use it anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ValidateBinLocation_4', 'Bin %V1% is not set up for poisons such as product %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ValidateBinLocation_5', 'Bin %V1% is not set up for the allergens of product %V2%. Use it anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ValidateBinLocation_6', 'Bin %V1% is not set up for the allergens of product %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCNPreDelivery_1', 'These consignments are already confirmed for delivery:%V1% Confirm them again?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_40', '%V1% has no default e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCNPreDelivery_2', 'These consignments are already confirmed for delivery: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_19', 'There is no e-mail template for the pre-delivery confirmation.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_52', 'There is no SMS template for the pre-delivery confirmation.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_53', '%V1% has no telephone number of the type the SMS template uses.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCRMNotes_4', 'Could not check for the next task of this note.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCRMNotes_3', 'The recurrence interval of this note is not known: no next task was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_1', 'Pricing code %V1% was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_4', 'Pricing code %V1%: %V2% active effective date(s) have no quantity breaks.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_5', 'Pricing code %V1% has no errors.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_7', 'The pricing of these codes holds table types that differ from the codes own:%V1% Correct them now?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_8', 'The pricing table types have been corrected.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_9', 'Pricing table types corrected for: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsChildAccountMapping', 'Could not connect to the child companys database: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('AccountMappedEmailMessage', 'These accounts have been mapped: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('AccountMappedEmailSubject', 'Accounts mapped for company %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsChildCostCentreMapping', 'Could not connect to the child companys database: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdFileAlreadyExists', 'File %V1% already exists.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdFileDoesNotExist', 'File %V1% does not exist.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCommonFunctions_1', 'No print form was found for %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdFieldLength', '%V1%.%V2% holds at most %V3% characters; the value has %V4%: %V5%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('MaxRetriesReached', '%V1% was tried as often as allowed and did not succeed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdInvalid', '%V1% is not valid.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdNotEmptyInvalid', '%V1% must be empty.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('LastUpdatedOnly_Tooltip', 'Last updated by %V1% on %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('LastUpdatedEnteredOnly_Tooltip', 'Entered by %V1% on %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('LastUpdated_Tooltip', 'Entered by %V1% on %V2%, last updated by %V3%, uploaded %V4%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdDocumentSaved', '%V1% %V2% has been saved.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdRecordLocked_2', '%V1% %V2% is being edited by %V3%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdrecordlocked', 'This record is being edited by %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_74', 'Consignment %V1%: container %V3% already belongs to consignment %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmInvoiceListing_16', 'Web user %V1% has no e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmInvoiceListing_8', 'The e-mail was sent to %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmInvoiceListing_6', 'The e-mail was sent.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Tracking_1', 'The consignment is being delivered or has been delivered: it cannot be split.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Tracking_SplitDGQuestion', 'Line %V2% (%V1%) holds %V3% %V4% of dangerous goods in %V5% items weighing %V6%. How many of the items are dangerous goods?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Tracking_2', 'Please enter how many items are dangerous goods: 1 is taken.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TrackAndTrace_InTransit_Local', 'In transit%V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TrackAndTrace_InTransit', 'In transit to %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TrackAndTrace_Depot', 'At %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TrackAndTrace_Delivered', 'Delivered')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TrackAndTrace_AwaitingPickup', 'Awaiting pickup')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCopyPricingGeneric_1', 'The pricing was not copied: these rows have duplicate quantity breaks: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreateNotification_1', 'There is no e-mail template for %V1%: no notification was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCreditorInvoiceExport_2', 'There is no default folder for the export file %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCreditorInvoiceExport_1', 'The export was cancelled: some GL codes are not mapped or do not exist. File: %V1%. GL codes: %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournal_1', 'Journal %V1% has been changed by someone else meanwhile. Please open it again.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalReverse_1', 'Journal %V1% cannot be reversed: its date %V2% is before the invoice date %V3%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalUpdate_1', 'Journal %V1% cannot be updated: its date %V2% is before the invoice date %V3%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalReverse_2', 'Journal %V1% cannot be reversed: the invoice belongs to another creditor.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalUpdate_2', 'Journal %V1% cannot be updated: the invoice belongs to another creditor.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalReverse_3', 'Journal %V1% cannot be reversed: the invoice has not been updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalUpdate_3', 'Journal %V1% cannot be updated: the invoice has not been updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ServiceTaxAccount_1', 'The creditor service GL account is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ServiceTaxAccount_2', 'The creditor service GL location is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TaxAccount_1', 'The creditor tax GL account is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TaxAccount_2', 'The creditor tax GL location is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditor_ServiceInvoiceConversion_4', 'The creditor tax invoice type is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditor_ServiceInvoiceConversion_2', 'The lines of the service invoice were not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditor_ServiceInvoiceConversion_1', 'The service invoice was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditor_ServiceInvoiceConversion_3', 'This service invoice has already been converted.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditor_ServiceInvoiceConversion_5', 'This service invoice has not been updated: it cannot be converted.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('UpdateReleaseForPickingFlag_1', 'Some of the orders are assigned to a picker.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelCustomerOrder_1', 'This order is already cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelCustomerOrder_2', 'An order in this financial status cannot be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelCustomerOrder_4', 'This order cannot be cancelled: it is on slip %V1%, which is still assigned to %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelCustomerOrder_6', 'This order cannot be cancelled: it has been released for picking.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelCustomerOrder_3', 'Order cancelled')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_15', 'Order %V2% cannot be cancelled: consignment %V1% is already in accounts.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_1', 'Order %V1% has not been picked: there is nothing to reverse.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_8', 'Order %V1% is in transit: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_2', 'Order %V1% cannot be reversed in its financial status.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_4', 'Order %V1% is in accounts: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_10', 'Order %V1% is posted: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_3', 'Order %V1% cannot be reversed: only the last back order of the sales order can be.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_5', 'Order %V1% cannot be reversed: its warehouse is in stocktake.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_6', 'The consignment of this order is in transit or out on delivery: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_9', 'The consignment of this order is on a manifest: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseCustomerOrder_7', 'The consignment of this order is on a manifest. Reverse the order anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCustomerOrder_72', 'This order is waiting in the server queue: it cannot be reversed now.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCustomerOrder_87', 'Order %V1% cannot be reversed: its transfer stock order is assigned to a picker.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmCustomerOrder_89', 'Order %V1% cannot be reversed: its transfer stock order is under way.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdLockedBy', '%V1% is being edited by %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_14', 'These orders were left out: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_3', 'Order %V1% is no longer on this slip.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelCustomerOrder_5', 'This order cannot be changed: it is on slip %V1%, which is still assigned to %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_6', 'Order %V1% is already on slip %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_9', 'Order %V1% is assigned to %V2%: it cannot be put on a slip.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_8', 'Slip %V1% is completed: no orders can be added to it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_7', 'Slip %V1% is cancelled: no orders can be added to it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_10', 'Slip %V1% is assigned to %V2%: no orders can be added to it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_11', 'The order is for another warehouse than the slip.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_12', 'The order is for another principal than the slip.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrder_13', 'The order goes to another destination than the slip.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProcessCustomerOrder_TPIHeaderNote', 'Third party invoice')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProcessCustomerOrder_TPIFooterNote', 'Job reference: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrderBulkSlip', 'The slip has no status: it was not saved.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrderBulkSlip_1', 'Slip %V1% cannot be cancelled: it is assigned to %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrderBulkSlip_2', 'Slip %V1% has not been picked.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrderBulkSlip_3', 'Slip %V1% is assigned to %V2%: it cannot be unassigned by you.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCustomerOrderBulkSlip_4', 'These orders are being edited: %V1% Leave them out and go on with the others?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCycleCountGeneration_1', 'Reading the products to count...')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCycleCountGeneration_2', 'Making the cycle counts...')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCycleCountGeneration_3', 'The cycle counts have been made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDGMatrix_1', 'These dangerous goods classes may not travel together: %V1% Go on anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDGMatrix_2', 'These UN numbers may not travel together: %V1% Go on anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDGMatrix_3', 'These dangerous goods classes may not be stored together: %V1% Go on anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDGMatrix_4', 'These UN numbers may not be stored together: %V1% Go on anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDeliveryRunSenderReceiver_1', 'Sender/receiver %V1% is being edited by %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CurrentPeriodNotFound', 'There is no open GL period for today.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('DocumentStorage_7', 'The document could not be saved in the document store.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('DocumentStorage_8', 'The document could not be removed from the document store.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('DocumentStorage_3', 'Document added: %V1%, reference type %V2%, reference %V3%, category %V4%, file %V5% (%V6%), version %V7%, notes %V8%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('DocumentStorage_4', 'Document changed: description %V1% to %V2%, reference type %V3% to %V4%, reference %V5% to %V6%, category %V7% to %V8%, file %V9% to %V10%, stored file %V11% to %V12%, version %V13% to %V14%, notes %V15% to %V16%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('DocumentStorage_9', 'The documents could not be saved in the document store.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDocument_Support_Note_1', 'There is no folder set up for support note documents.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('DynamicPricing_1', 'The pricing module %V1% was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsEPGDocument_1', 'This order has no emergency procedure guides to print.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_1', 'There is no e-mail template for %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsEmailLog_9', 'The e-mail has no export type.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsEmailLog_8', 'Export type %V1% is not set up for e-mailing.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ConsignmentInvoice_CosignmentListFileName', 'Invoice %V1% consignments.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('WarehouseInvoice_AttachmentFileName', 'Invoice %V1% details.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('WarehouseInvoice_Storage_AttachmentFileName', 'Invoice %V1% storage.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('WarehouseInvoice_StockOrder_AttachmentFileName', 'Invoice %V1% stock orders.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('InvoiceSummary_AttachmentFileName', 'Invoice %V1% summary.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('MailServer_1', 'There is no SMTP server set up for e-mail.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_33', 'CRM note %V1% was not found: no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_23', 'Consignment %V1% was not found: no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_16', 'Debtor %V1% was not found: no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_51', 'Consignment %V1%: sender %V2% has no e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_46', 'Consignment %V1%: a receiver has no e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('PrePickupEmailFilename', 'PrePickup.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('PreDeliveryEmailFilename', 'PreDelivery.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Consignment_PickupIntransitInstruction', 'Sent %V1%. Please have the goods ready for the driver.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_44', 'A receiver of the pre-delivery confirmation has a blank e-mail address (%V1%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_25', 'Debtor %V1%: a receiver has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_48', '%V1%: no scan log was found for %V2%, so its depot is not known.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_49', '%V1%: the depot of %V2% has no e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_50', '%V1%: a receiver of %V2% has a blank e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_47', 'Consignment %V1%: the receiver has no e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Consignment_PreDeliveryInstruction', 'Pre-delivery notice sent %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_21', 'Debtor %V1% has no e-mail address for proofs of delivery.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('FileNotFoundOnServer', 'File %V1% was not found on the server.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('FileEmpty', 'The file is empty.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_36', 'Creditor invoice %V1%: a receiver has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_35', 'Creditor invoice %V2% has an unknown adjustment flag (%V1%): no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_34', 'Creditor %V1% has no e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_37', 'Customer order %V1% was not found: no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_39', 'Report %V1%: a receiver has a blank e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsEmail_DocumentTemplate_1', 'Document %V1%: a receiver has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_18', 'Invoice %V1%: a receiver has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_26', 'There is no e-mail template for invoices of type %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('WarehouseInvoice_Summary_AttachmentFileName', 'Invoice %V1% summary.pdf')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_45', 'Manifest %V1% was not found: no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_31', 'Pallet load %V1%: a receiver has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_32', 'There is no e-mail address set up for pallet loads.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_42', 'Consignment %V1%: the sender has no e-mail address for the pickup notification.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_43', 'Consignment %V1%: a receiver of the pickup notification has a blank e-mail address.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_41', 'Sales order %V1% was not found: no e-mail was made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_29', 'Creditor %V1% has no e-mail address for purchase orders.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_30', 'Creditor %V1%: a receiver has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_20', 'Creditor %V1%: a receiver of the remittance advice has a blank e-mail address (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('EmailTemplate_22', 'GL period %V1% was not found: the statement was not e-mailed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsExportClass_1', 'File %V1% is in use and cannot be replaced.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsFCMRegister_1', 'The cancelled status of the register is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_Pricing_1', 'The imported prices will go to pricing code %V1%. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_Pricing_2', 'The template names no pricing code. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_10', 'Fleet item %V1% is being edited by %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_11', 'These fleet items are being edited and were left out: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_9', 'The ledger location of %V1% fleet item(s) was changed: %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_14', 'Every column of the template is in the file.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_26', 'The template has no columns that the file can fill.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_15', 'Some values in the file are not in the system yet. Create them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_20', 'There are no missing values to create.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_21', 'Create %V1% missing value(s) for %V2%?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_18', '%V1% value(s) for %V2% have been created.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_19', '%V1% value(s) for %V2% could not be created.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_25', 'Template %V1% has no columns set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_17', 'The file has no rows. Go on anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_22', 'This value is linked to another row already.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_13', 'Remove the mapping of %V1% to %V2%?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('AdminFeeWarehouseNotSet', 'The warehouse for admin fees is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('AdminFeeFlatRateMessage', 'Admin fee on invoice %V1%: %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('AdminFeePercentMessage', 'Admin fee of %V1% on invoice %V2%: %V3%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('FuelLevyMessage', 'Fuel levy on %V1% of transport charges of invoice %V2% at %V3%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSupport_9', 'Issue No: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSupport_10', 'Issue %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmJournal_11', 'The journal cannot be edited: these records are being edited: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('WatermarkText', 'COPY')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('RePrintDescription', 'Reprinted')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmMELNEREXBuilder_1', 'This is a standard builder. Overwrite it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmMELNEREXReport_1', 'This is a standard report. Overwrite it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmMELNEREXReport_2', 'Save it as a copy of your own instead?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMELNEREX_Builder_1', 'These reports and forms use the builder: %V1% %V2% Change it anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMELNEREX_Report_1', 'These forms use the report: %V1% Change it anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMELNEREX_Form_1', 'Delete this form? Its report and builder stay.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMELNEREX_Report_2', 'Delete this report?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMELNEREX_Builder_2', 'Delete this builder?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_2', 'Product %V1% has no stock record in the warehouse.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_6', 'The warehouse has no bin for the parts: nothing was issued.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_7', 'Warehouse %V1% has no bin for the finished goods: nothing was received.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_1', 'The BOM nests more than 50 levels deep: a BOM may contain itself.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmMFgJob_56', 'These products would go into negative stock: %V1% Correct them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_12', 'Jobs are released up to %V1%, fewer than the %V2% operating days ahead that are required.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_13', 'Jobs are released up to %V1%, more than the %V2% operating days ahead that are allowed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJobPartsUsed_1', 'Warehouse %V1% has no work-in-progress bin.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('SubcontractorPaymentInvoicing_8', 'The subcontractor payment status %V1% is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTripPlan_3', 'The trip plan has been changed by someone else meanwhile. Please open it again.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTripPlan_1', 'The driver is already on trip plan %V1% at that time.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_7', 'Total: %V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_8', 'Each batch must be a multiple of %V1% %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_9', 'Change the master batch quantity to fit?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_12', 'Product %V1% must be made in multiples of %V2% %V3%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_11', 'Yes: round up to %V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_10', 'No: round down to %V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_13', 'Product %V1%: use %V2% (Yes) or %V3% (No) %V4%?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_RecordsLocked', 'These batches are being edited: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_2', 'Some batches of the master batch are already under way: it cannot be changed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_3', 'The master batch is being edited by %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_1', 'The master batch has been changed by someone else meanwhile. Please open it again.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_4', 'The master batch is cancelled: reinstate it to forecast first.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_5', 'Only a forecast master batch can be confirmed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_6', 'The master batch belongs to batch card %V1%: confirm that one instead.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatchPlanning_6', 'None of the batches of master batch %V1% can be planned.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatchPlanning_1', 'Batches of master batch %V1% are already planned. Plan them again?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('NotificationExport_1', 'Consignment %V1%: an image has no file name.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsOpenTimes_1', 'A start day is not valid.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsOpenTimes_2', 'An end day is not valid.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsOpenTimes_3', 'A time is not valid.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_1', 'The pick job was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_2', 'Only a pick job in progress can be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_3', 'The pick job was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_4', 'Only an issued pick job can be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_7', 'The job is in put-away: its pick job cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_5', 'The job has an active pick job: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPickJob_6', 'The picked stock has been used: the pick job cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPreDeliveryConfirmation_3', 'Manifest %V1% is being edited: %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPreDeliveryConfirmation_1', 'These consignments will be taken off the confirmation:%V1% Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_2', 'A consignment is being edited and was left out: %V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_3', 'A customer order is being edited and was left out: %V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_8', 'A stock order is being edited and was left out: %V1% %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPreDeliveryConfirmation_2', '%V1% on manifest %V2% has already confirmed. Confirm again?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPreDeliveryConfirmation_4', 'This pre-delivery confirmation is already complete.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPreInvoice_ServiceCharge_1', 'Service charge %V1% is already invoiced.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPricing_2', 'This pricing already exists. Update it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPricing_5', 'This pricing already exists. Update it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPricing_6', 'This pricing overlaps existing ranges. Update it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCheckPricingCode_6', 'Pricing code %V1% has warnings. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPrintManifestDGPrint_1', 'The manifest holds dangerous goods: print their documents too.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPrintManifestTallySheet_1', 'The manifest tally sheet query is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPrintManifestTallySheet_2', 'The consignment tally sheet query is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProcedure_2', 'Another procedure for this product is active: this one cannot be made inactive.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProcedure_1', 'Another procedure for this product is the default. Make this one the default?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProcedure_3', 'An inactive procedure cannot be the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProcessNotification_1', '%V1% is not a valid mobile number: the SMS was not sent.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsProductCostProvisionalTooltip', 'This cost is provisional.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsInvoiceUpdate_9', 'There is no BAS period for %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPurchaseOrder_1', 'The order can no longer be confirmed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPurchaseOrder_4', 'First update the final costs of product %V1% received %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPurchaseOrder_5', 'Trolley %V1% has not been returned: return it with a sales return before creating the order.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPutAway_1', 'The put-away is complete.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPutAway_2', 'The put-away is cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPutaway_3', 'The put-away is assigned to %V1%. Go on anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmQA_PropertyValue_8', 'There is a supplier entry for this product. Use it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmQA_PropertyValue_7', 'Pick a supplier for this product?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmQA_PropertyValue_5', 'No supplier was picked. Try again?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('RecordLock_1', 'This record is being edited by %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('RecordLock_2', '%V1% has not used %V3% for %V2% minutes. Take it over?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsRoutingDetail_2', 'There is already an active routing for this product: this one must be active too.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsRoutingDetail_1', 'Another routing is the default. Replace it?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsRoutingDetail_3', 'An inactive routing cannot be the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseSalesOrder_1', 'Order %V1% is despatched or cancelled: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseSalesOrder_2', 'Order %V1% has been changed by someone else meanwhile. Please open it again.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseSalesOrder_4', 'Order %V1% is in accounts: it cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseSalesOrder_3', 'Order %V1% cannot be reversed: only the last back order of the sales order can be.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReverseSalesOrder_5', 'Order %V1% cannot be reversed: its warehouse is in stocktake.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_25', 'Reversing would make stock of purchase order %V1% in warehouse %V2% negative: %V3% Reverse anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_27', 'Reversing would make stock of purchase order %V1% in warehouse %V2% negative: %V3%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_26', 'Purchase order %V1% has been received: the order cannot be reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_WithMfgAndUseByDate', 'Product %ProductCode%, batch %SerialBatch% (made %MfgDate%, use by %UseByDate%) in bin %BinCode%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_WithSerialBatch', 'Product %ProductCode%, batch %SerialBatch% in bin %BinCode%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_NoTraceability', 'Product %ProductCode% in bin %BinCode%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_24', 'There is not enough stock to reverse this credit note: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_23', 'There is not enough stock to reverse this order: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_1', 'Order %V1% is being edited (%V2%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_3', 'Order %V1% cannot be picked automatically: its warehouse does not keep one bin per product.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_2', 'Order %V1% has traceable products: it cannot be picked automatically.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('MoveSalesOrder_1', 'Only an order on credit hold or ready can be moved.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('MoveSalesOrder_2', 'The order has no lines to move.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('MoveSalesOrder_3', 'Product %V1% is not stocked in the new warehouse.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_10', 'The order has been changed by someone else meanwhile. Please open it again.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_11', 'The order is fully invoiced. Move it anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelSalesOrder_1', 'This order is already cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_14', 'These orders are being edited: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_22', 'These orders were left out: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_21', 'Order %V1% is being edited by %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_15', 'Order %V1% is invoiced.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_16', 'Order %V1% is not ready yet.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_17', 'Order %V1% is being purchased.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_18', 'Order %V1% is not in a status that can be processed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_19', 'These orders were left out: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrder_8', 'Only a forecast order can become a quote.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrderAutoDespatch_1', 'Order %V1% is being edited by %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_57', 'There is no bin to pick the stock from.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrderAutoDespatch_2', 'There is not enough stock of product %V1% for the pick.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsSalesOrderBulk_1', 'Order %V1% is being edited: nothing was processed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_78', 'These products are made to order: %V1% Create their master batches?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_79', 'These products are made to order: %V1% Create their jobs?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_85', '%V1% master batch window(s) have been opened.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_86', '%V1% job window(s) have been opened.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_80', 'These products already have master batches: %V1% Change them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_81', 'These products already have jobs: %V1% Change them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_87', '%V1% master batch window(s) have been opened for editing.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_88', '%V1% job window(s) have been opened for editing.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_89', '%V1% new master batch(es) were made for: %V2% Keep them?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_90', '%V1% existing job(s) were changed for: %V2% Keep the changes?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_91', '%V1% new master batch(es) have been deleted.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_92', '%V1% job change(s) have been undone.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSalesOrder_97', 'These make-to-order items will be cancelled: %V1% Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmStockMovement_26', 'Product %V1% needs more of component %V3% than the %V2% in stock.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsManualInvoicePrint_1', 'Set the number of copies in the printer driver.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Continued', 'Continued...')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelSalesOrder_2', 'Only a priced order can be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsServerQueue_1', 'No stock of product %V1% was found for customer order %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsStockForecast_1', 'No products were found for the forecast.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsStockForecast_2', 'The product has no default BOM.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsStockSnapshot_1', 'The pallet unit of measure is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsStocktakeLineCount_1', 'The product has no stock record in this warehouse.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdLocked', 'This record is being edited by %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_38', 'A vehicle of this manifest is being edited by %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_4', 'Manifest %V1% could not be put in transit.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_138', 'Please enter the vehicle type.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_15', 'The manifest holds proposed consignments: it cannot be set to %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_105', 'These consignments need a pre-pickup or pre-delivery confirmation first: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_108', 'Some consignments were only partly saved to the manifest. Put it in transit anyway?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_97', 'The manifest needs a vehicle before it can be set to %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_32', 'A manifest without a subcontractor needs a vehicle before it can be set to %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_33', 'A vehicle of the manifest is already on another manifest that is %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_5', 'Manifest %V1% has open orders: %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmTMS_Manifest_106', 'Manifest %V1% has orders that are not despatched: %V2%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_6', 'Manifest %V1% is %V2% (updated by %V3%): nothing can be scanned onto it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_ThirdPartyInvoice_1', 'There is no folder set up for third party invoice documents.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Telephone_1', 'Only one telephone number can be the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Telephone_4', 'Only one fax number can be the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('GLPeriod_Generic_1', 'There is no open GL period for %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReplacementTaxInvoice', 'Replaces tax invoice %V1% (%V2%)')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('ReplacedTaxInvoice', 'Replaced by tax invoice %V1% (%V2%)')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPackage_1', 'Package %V1% is on manifest %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTMS_Manifest_7', 'Package %V1% is %V2% (updated by %V3%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_5', '%V1% of the parent consignments charge:')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_8', 'The average weight per unit (%V1%) is above the largest commodity maximum (%V2%): the commodity rates do not apply.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_2', 'Pickup charge skipped: the pickup was added automatically.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_1', 'Delivery charge skipped: the delivery was added automatically.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_4', 'Transfer charge skipped: pickup and delivery are at the same depot.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_6', 'Not charged: a zero cost consignment.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTransportPricing_GeneralFreight_7', 'Not charged in this consignment status.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('UnitOfMeasure_1', 'The unit of measure was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsVALLATROStockRequired_3', 'Product %V1% (%V2%) has no formula.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsVALLATROStockRequired_1', 'The product has no formula.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsVALLATROStockRequired_2', 'The product was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsWarehousePricing_StockOrder_1', 'The stock order is already invoiced or in accounts: it was not repriced.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmWebUser_8', 'The only debtor of the web user must be the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmWebUser_7', 'Only one debtor can be the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmWebUser_9', 'Please choose the default debtor.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsWithholdingTax_1', 'Delete this line?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsXtraGridToReport_1', 'There is no grid to print.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsXtraGridToReport_2', 'Please enter a title for the printout.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmClientPreferences_1', 'Parameter %V1%, code %V2%, ID %V11%: %V5%. Dates %V3%, %V4%. Flags %V6%, %V7%, %V8%, %V9%, %V10%. Numbers %V14%, %V15%, %V16%, %V17%, %V18%, %V19%, %V20%, %V21%, %V22%, %V23%, %V30%, %V31%, %V32%. Texts %V25%, %V26%, %V27%, %V28%, %V29%. Row colour %V24%. Modified %V12%, last updated %V13%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPromotionPrice_AnyProducts', 'Any of these products')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmPromotionPrice_AllProducts', 'All of these products')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalReverse_4', 'Journal %V1% cannot be reversed: it has been allocated (outstanding %V2% of %V3%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorJournalReverse_5', 'Journal %V1% cannot be reversed: it has been allocated (outstanding %V2% of %V3%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_6', 'Manifest %V1% has been created.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsAutoManifest_8', 'Consignments were added to manifest %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('UniqueField', '%V1% %V2% is already in use. %V3%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('UniqueFieldMandatory', '%V1% must not be empty. %V3%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Telephone_2', '%V1% is not a known telephone type.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('Telephone_3', 'Please enter the %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmWebUser_6', 'Please choose the %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_3', 'Product %V1% has no stock record in warehouse %V2%: the stock was not updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_1', 'The order is below the minimum of %V1% units, %V2% value or %V3% weight for product group %V4%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_2', 'Product group %V2% must be ordered in multiples of %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_3', 'The order is below the minimum of %V1% units, %V2% value or %V3% weight for product %V4%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_4', 'Product %V2% must be ordered in multiples of %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_5', 'The order is below the minimum of %V1% units, %V2% value or %V3% weight.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_6', 'The order must be in multiples of %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_1_Cont', 'The order is below the minimum of %V1% units, %V2% value or %V3% weight for product group %V4%. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_2_Cont', 'Product group %V2% should be ordered in multiples of %V1%. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_3_Cont', 'The order is below the minimum of %V1% units, %V2% value or %V3% weight for product %V4%. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_4_Cont', 'Product %V2% should be ordered in multiples of %V1%. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_5_Cont', 'The order is below the minimum of %V1% units, %V2% value or %V3% weight. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMinSalesOrder_6_Cont', 'The order should be in multiples of %V1%. Continue?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsPurchaseOrderCostUpdate_1', 'Cost update %V1% can no longer be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSupport_7', 'You have no e-mail address. Send from %V1%?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmSupport_8', 'There is no receiver. Send to %V1%?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMasterBatch_StockIssued', 'Stock has already been issued to these batches: %V1% Continue?')
GO

-- ---------------------------------------------------------------- Business layer: transport, warehouse, orders and their lists (DBStructure)

-- Transport: consignments, manifests, freight
CREATE TABLE [Address] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Address] nvarchar(max) NOT NULL DEFAULT '',
    [Postcode] nvarchar(255) NOT NULL DEFAULT '',
    [Suburb] nvarchar(255) NOT NULL DEFAULT '',
    [StateID] bigint NOT NULL DEFAULT 0,
    [State] nvarchar(255) NOT NULL DEFAULT '',
    [CountryID] bigint NOT NULL DEFAULT 0,
    [AddressHash] nvarchar(255) NOT NULL DEFAULT '',
    [Latitude] decimal(18,6) NOT NULL DEFAULT 0,
    [Longitude] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Consignment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssignedToID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [TailLiftOnPickupFlag] int NOT NULL DEFAULT 0,
    [SideLoaderOnPickupFlag] int NOT NULL DEFAULT 0,
    [DestinationArrivedDate] datetime NULL,
    [DestinationArrivedUserID] bigint NOT NULL DEFAULT 0,
    [PhysicalStatusID] bigint NOT NULL DEFAULT 0,
    [DeliveryDepotID] bigint NOT NULL DEFAULT 0,
    [AutoDelivery] int NOT NULL DEFAULT 0,
    [PickupDepotID] bigint NOT NULL DEFAULT 0,
    [ActualDeliveryDate] datetime NULL,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [PreDeliveryCompleted] int NOT NULL DEFAULT 0,
    [PreDeliveryBookinDate] datetime NULL,
    [PreDeliveryRejected] int NOT NULL DEFAULT 0,
    [PODID] bigint NOT NULL DEFAULT 0,
    [Consignment_Number] nvarchar(255) NOT NULL DEFAULT '',
    [Consignment_Reference] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverManAddress] int NOT NULL DEFAULT 0,
    [ReceiverID] bigint NOT NULL DEFAULT 0,
    [SenderAddressID] bigint NOT NULL DEFAULT 0,
    [SenderAreaID] bigint NOT NULL DEFAULT 0,
    [ReceiverAddressID] bigint NOT NULL DEFAULT 0,
    [ReceiverAreaID] bigint NOT NULL DEFAULT 0,
    [Consignment_Date] datetime NULL,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [IsDamaged] int NOT NULL DEFAULT 0,
    [IsLate] int NOT NULL DEFAULT 0,
    [IsShort] int NOT NULL DEFAULT 0,
    [TailLiftOnDeliveryFlag] int NOT NULL DEFAULT 0,
    [SideLoaderOnDeliveryFlag] int NOT NULL DEFAULT 0,
    [PickupArrivedDate] datetime NULL,
    [PickupArrivedUserID] bigint NOT NULL DEFAULT 0,
    [Instructions] nvarchar(max) NOT NULL DEFAULT '',
    [StockOrderID] bigint NOT NULL DEFAULT 0,
    [CustomerReference] nvarchar(255) NOT NULL DEFAULT '',
    [SenderID] bigint NOT NULL DEFAULT 0,
    [SenderManAddress] int NOT NULL DEFAULT 0,
    [SenderName] nvarchar(255) NOT NULL DEFAULT '',
    [SenderContactName] nvarchar(255) NOT NULL DEFAULT '',
    [SenderTelephoneNo] nvarchar(255) NOT NULL DEFAULT '',
    [PickupFlag] int NOT NULL DEFAULT 0,
    [PickupDate] datetime NULL,
    [PickupTimeFrom] datetime NULL,
    [PickupTimeTo] datetime NULL,
    [ReceiverName] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverContactName] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverTelephoneNo] nvarchar(255) NOT NULL DEFAULT '',
    [DeliveryFlag] int NOT NULL DEFAULT 0,
    [DeliveryDate] datetime NULL,
    [DeliveryTimeFrom] datetime NULL,
    [DeliveryTimeTo] datetime NULL,
    [ActualDeliveryTime] datetime NULL,
    [SalesmanID] bigint NOT NULL DEFAULT 0,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [PODRequiredFlag] int NOT NULL DEFAULT 0,
    [TransportModeID] bigint NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGShippingDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGPAckGroupID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [OrgSubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [OverrideSubTotal] int NOT NULL DEFAULT 0,
    [ExtraCharges] decimal(18,6) NOT NULL DEFAULT 0,
    [Tax] decimal(18,6) NOT NULL DEFAULT 0,
    [Total] decimal(18,6) NOT NULL DEFAULT 0,
    [Note] nvarchar(max) NOT NULL DEFAULT '',
    [Forwarding_PreforwarderID] bigint NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] bigint NOT NULL DEFAULT 0,
    [Forwarding_PreforwardingReference] nvarchar(255) NOT NULL DEFAULT '',
    [Forwarding_OnforwardingReference] nvarchar(255) NOT NULL DEFAULT '',
    [PricingDetail] nvarchar(max) NOT NULL DEFAULT '',
    [InsurerOfGoods] nvarchar(255) NOT NULL DEFAULT '',
    [InsuredValue] decimal(18,6) NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [AutoPickup] int NOT NULL DEFAULT 0,
    [CubicWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [CubicOnForwardWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeOnForwardWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [CustomerManAddress] int NOT NULL DEFAULT 0,
    [CustomerAddress] nvarchar(max) NOT NULL DEFAULT '',
    [CustomerContactName] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerName] nvarchar(255) NOT NULL DEFAULT '',
    [CNQuoteID] bigint NOT NULL DEFAULT 0,
    [ConsignImported] int NOT NULL DEFAULT 0,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [ContainerID] bigint NOT NULL DEFAULT 0,
    [SealNo] nvarchar(255) NOT NULL DEFAULT '',
    [PrintDate] datetime NULL,
    [PrintCount] int NOT NULL DEFAULT 0,
    [ExtraChargeCalcDescription] nvarchar(max) NOT NULL DEFAULT '',
    [ExtraChargesPricedOK] int NOT NULL DEFAULT 0,
    [ConsignmentCalcDescription] nvarchar(max) NOT NULL DEFAULT '',
    [PricedOK] int NOT NULL DEFAULT 0,
    [BookInFlag] int NOT NULL DEFAULT 0,
    [ZeroCostConsignment] int NOT NULL DEFAULT 0,
    [IsConsolidatedChild] int NOT NULL DEFAULT 0,
    [IsConsolidatedParent] int NOT NULL DEFAULT 0,
    [ConsolidatedParentID] bigint NOT NULL DEFAULT 0,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [ReturnRequestID] bigint NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [IsSpecialRequirements] int NOT NULL DEFAULT 0,
    [Job_Reference] nvarchar(255) NOT NULL DEFAULT '',
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [EDIResponseRequired] int NOT NULL DEFAULT 0,
    [TransitDays] decimal(18,6) NOT NULL DEFAULT 0,
    [IsOversizeLoad] int NOT NULL DEFAULT 0,
    [IsHandUnload] int NOT NULL DEFAULT 0,
    [IsTailLift] int NOT NULL DEFAULT 0,
    [IsPhoneCall] int NOT NULL DEFAULT 0,
    [IsChepTransfer] int NOT NULL DEFAULT 0,
    [IsTimeslot] int NOT NULL DEFAULT 0,
    [IsPickupBooking] int NOT NULL DEFAULT 0,
    [LoadInterfaced] int NOT NULL DEFAULT 0,
    [LoadInterfacedDate] datetime NULL,
    [PalletPickUpForConsignmentID] bigint NOT NULL DEFAULT 0,
    [RequiresPreDelivery] int NOT NULL DEFAULT 0,
    [DirectDeliveryFlag] int NOT NULL DEFAULT 0,
    [TotalCost] decimal(18,6) NOT NULL DEFAULT 0,
    [ConsignmentPickupOptionID] bigint NOT NULL DEFAULT 0,
    [ActualPickupDate] datetime NULL,
    [TotalWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalItems] int NOT NULL DEFAULT 0,
    [TotalCostWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [ContainerPickupSenderID] bigint NOT NULL DEFAULT 0,
    [ContainerPickupDirectFlag] int NOT NULL DEFAULT 0,
    [ContainerDropOffReceiverID] bigint NOT NULL DEFAULT 0,
    [ContainerDropOffDirectFlag] int NOT NULL DEFAULT 0,
    [SenderResidentialFlag] int NOT NULL DEFAULT 0,
    [ReceiverResidentialFlag] int NOT NULL DEFAULT 0,
    [RevenueIncompleteFlag] int NOT NULL DEFAULT 0,
    [RevenueManuallyAdjusted] int NOT NULL DEFAULT 0,
    [ExternalNo] nvarchar(255) NOT NULL DEFAULT '',
    [ExternalID] nvarchar(255) NOT NULL DEFAULT '',
    [CarrierLabelFileName] nvarchar(255) NOT NULL DEFAULT '',
    [SendInstructions] nvarchar(max) NOT NULL DEFAULT '',
    [RecvInstructions] nvarchar(max) NOT NULL DEFAULT '',
    [ConsolidatedPricingFlag] int NOT NULL DEFAULT 0,
    [DimensionsExceededFlag] int NOT NULL DEFAULT 0,
    [LastViewed] datetime NULL,
    [LastViewedByID] bigint NOT NULL DEFAULT 0,
    [NotSplitFlag] int NOT NULL DEFAULT 0,
    [PickupScheduledTime] datetime NULL,
    [DeliveryScheduledTime] datetime NULL,
    [TimedJobPickupTime] datetime NULL,
    [TimedJobDeliveryTime] datetime NULL,
    [UsingActualDimensionsFlag] int NOT NULL DEFAULT 0,
    [AlwaysUseActualDimensionsFlag] int NOT NULL DEFAULT 0,
    [AlwaysUseDeclaredDimensionsFlag] int NOT NULL DEFAULT 0,
    [MultiLoadFlag] int NOT NULL DEFAULT 0,
    [MultiLoadParentConsignmentID] bigint NOT NULL DEFAULT 0,
    [CustomerPickupFlag] int NOT NULL DEFAULT 0,
    [CustomerDropOffFlag] int NOT NULL DEFAULT 0,
    [LabelImageFilename] nvarchar(255) NOT NULL DEFAULT '',
    [ExternalCommodityID] bigint NOT NULL DEFAULT 0,
    [BookingReference] nvarchar(255) NOT NULL DEFAULT '',
    [HasExceptionsFlag] int NOT NULL DEFAULT 0,
    [PickupAttempts] int NOT NULL DEFAULT 0,
    [PODImageFilename] nvarchar(255) NOT NULL DEFAULT '',
    [LabelPrintCount] int NOT NULL DEFAULT 0,
    [PickupReportedFlag] int NOT NULL DEFAULT 0,
    [DeliveryReportedFlag] int NOT NULL DEFAULT 0,
    [DestinationDeliveredDate] datetime NULL
)
GO

CREATE TABLE [TMS_ConsignmentLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [Weight] decimal(18,6) NOT NULL DEFAULT 0,
    [Cubic] decimal(18,6) NOT NULL DEFAULT 0,
    [Items] decimal(18,6) NOT NULL DEFAULT 0,
    [Pallets] decimal(18,6) NOT NULL DEFAULT 0,
    [PalletSpaces] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [HeightVariesFlag] int NOT NULL DEFAULT 0,
    [WidthVariesFlag] int NOT NULL DEFAULT 0,
    [LengthVariesFlag] int NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [DeclaredItems] decimal(18,6) NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [PalletTypeID] bigint NOT NULL DEFAULT 0,
    [Density] decimal(18,6) NOT NULL DEFAULT 0,
    [CubicWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NOT NULL DEFAULT '',
    [QtItems] decimal(18,6) NOT NULL DEFAULT 0,
    [QtPallets] decimal(18,6) NOT NULL DEFAULT 0,
    [QtPalletTypeID] bigint NOT NULL DEFAULT 0,
    [QtPalletSpaces] decimal(18,6) NOT NULL DEFAULT 0,
    [QtWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [QtWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [QtLength] decimal(18,6) NOT NULL DEFAULT 0,
    [QtHeight] decimal(18,6) NOT NULL DEFAULT 0,
    [QtCubic] decimal(18,6) NOT NULL DEFAULT 0,
    [QtDensity] decimal(18,6) NOT NULL DEFAULT 0,
    [Comment] nvarchar(255) NOT NULL DEFAULT '',
    [DeclaredPallets] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredLength] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredHeight] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredCubic] decimal(18,6) NOT NULL DEFAULT 0,
    [StartAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [EndAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [NetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargingMethodID] bigint NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeFixedAmt] decimal(18,6) NOT NULL DEFAULT 0,
    [MinChargeAmt] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [LineTax] decimal(18,6) NOT NULL DEFAULT 0,
    [LineTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [DGWeightValue] decimal(18,6) NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGWeightType] nvarchar(255) NOT NULL DEFAULT '',
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGShippingDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [DGPackTypeDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGNumberOfPacks] int NOT NULL DEFAULT 0,
    [DGQty] decimal(18,6) NOT NULL DEFAULT 0,
    [DG_UOMID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [DGFreightFlag] int NOT NULL DEFAULT 0,
    [PricedOK] int NOT NULL DEFAULT 0,
    [CommodityDetailDesc] nvarchar(max) NOT NULL DEFAULT '',
    [CalcDescription] nvarchar(max) NOT NULL DEFAULT '',
    [ConsignmentChildID] bigint NOT NULL DEFAULT 0,
    [ProdAltUOMID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderLineID] bigint NOT NULL DEFAULT 0,
    [StockOrderLineID] bigint NOT NULL DEFAULT 0,
    [UnitQty] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(255) NOT NULL DEFAULT '',
    [PackageTypeID] bigint NOT NULL DEFAULT 0,
    [CostWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [ManualPrice] decimal(18,6) NOT NULL DEFAULT 0,
    [UseManualPrice] int NOT NULL DEFAULT 0,
    [CalculatedUsingActuals] int NOT NULL DEFAULT 0,
    [ParentConsignmentLineID] bigint NOT NULL DEFAULT 0,
    [LimitedDGQuantityFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Priority] int NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0,
    [FixedAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [Rate] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [TaxAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [Total] decimal(18,6) NOT NULL DEFAULT 0,
    [Comment] nvarchar(255) NOT NULL DEFAULT '',
    [Override] int NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [AutoPopulated] int NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] int NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] bigint NOT NULL DEFAULT 0,
    [ConsignmentContainerID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentCost] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [QuoteID] bigint NOT NULL DEFAULT 0,
    [OnforwardCost] decimal(18,6) NOT NULL DEFAULT 0,
    [OverrideOnforwardCost] int NOT NULL DEFAULT 0,
    [PreForwardCost] decimal(18,6) NOT NULL DEFAULT 0,
    [OverridePreforwardCost] int NOT NULL DEFAULT 0,
    [ShippingCost] decimal(18,6) NOT NULL DEFAULT 0,
    [SubContractorCost] decimal(18,6) NOT NULL DEFAULT 0,
    [LinehaulCost] decimal(18,6) NOT NULL DEFAULT 0,
    [LocalCost] decimal(18,6) NOT NULL DEFAULT 0,
    [ExtraCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalCost] decimal(18,6) NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] bigint NOT NULL DEFAULT 0,
    [Forwarding_OnforwardingReference] nvarchar(255) NOT NULL DEFAULT '',
    [ImportOnForwardCost] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CNItemLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentLineID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderLineID] bigint NOT NULL DEFAULT 0,
    [LabelVerified] int NOT NULL DEFAULT 0,
    [Barcode] nvarchar(255) NOT NULL DEFAULT '',
    [PODID] bigint NOT NULL DEFAULT 0,
    [Weight] decimal(18,6) NOT NULL DEFAULT 0,
    [Cubic] decimal(18,6) NOT NULL DEFAULT 0,
    [Items] decimal(18,6) NOT NULL DEFAULT 0,
    [Pallets] decimal(18,6) NOT NULL DEFAULT 0,
    [PalletSpaces] decimal(18,6) NOT NULL DEFAULT 0,
    [DGWeightValue] decimal(18,6) NOT NULL DEFAULT 0,
    [ItemNo] int NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [BarcodeImage] varbinary(max) NULL,
    [Barcode2D] nvarchar(255) NOT NULL DEFAULT '',
    [ArticleNumber] nvarchar(255) NOT NULL DEFAULT '',
    [SerialBatch] nvarchar(255) NOT NULL DEFAULT '',
    [StockOrderLineID] bigint NOT NULL DEFAULT 0,
    [ChildCNItemLineID] bigint NOT NULL DEFAULT 0,
    [LastScanDate] datetime NULL
)
GO

CREATE TABLE [MELNEREX_Form] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MELNEREXBuilderID] bigint NOT NULL DEFAULT 0,
    [MELNEREXReportID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Code] nvarchar(255) NOT NULL DEFAULT '',
    [ReportLayout] varbinary(max) NULL,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [DataSourceTypeID] bigint NOT NULL DEFAULT 0,
    [DataSourceName] nvarchar(255) NOT NULL DEFAULT '',
    [IsModified] int NOT NULL DEFAULT 0,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [DateUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [ReportItemID] bigint NOT NULL DEFAULT 0,
    [DesignFilterString] nvarchar(max) NULL,
    [DesignPreviewRows] int NOT NULL DEFAULT 0,
    [NextFormID] bigint NOT NULL DEFAULT 0,
    [ModuleID] bigint NOT NULL DEFAULT 0,
    [AlwaysPrintNextForm] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CNItemDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ConsignmentLineID] bigint NOT NULL DEFAULT 0,
    [ItemNo] int NOT NULL DEFAULT 0,
    [ItemType] int NOT NULL DEFAULT 0,
    [BarCode] nvarchar(255) NOT NULL DEFAULT '',
    [Scanned] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentPlanning] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LocationReferenceID] bigint NOT NULL DEFAULT 0,
    [OutProposedFlag] int NOT NULL DEFAULT 0,
    [LocationReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [InActualFlag] int NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [OutActualFlag] int NOT NULL DEFAULT 0,
    [LastMovementDate] datetime NULL,
    [InProposedFlag] int NOT NULL DEFAULT 0,
    [RemovedFromActiveManifestFlag] int NOT NULL DEFAULT 0,
    [ActualArrivalTime] datetime NULL
)
GO

CREATE TABLE [TMS_ManifestLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [LineStatusID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [ManifestType] int NOT NULL DEFAULT 0,
    [OrderPosition] int NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [LastMovementDate] datetime NULL,
    [ManifestActivityID] bigint NOT NULL DEFAULT 0,
    [LocalManifestCalculationMethodID] bigint NOT NULL DEFAULT 0,
    [GPSStatusID] bigint NOT NULL DEFAULT 0,
    [ManifestFleetID] bigint NOT NULL DEFAULT 0,
    [ActualArrivalTime] datetime NULL,
    [PrevPlanningID] bigint NOT NULL DEFAULT 0,
    [NextPlanningID] bigint NOT NULL DEFAULT 0,
    [ScannedOntoManifestFlag] int NOT NULL DEFAULT 0,
    [ScannedIntoDepotFlag] int NOT NULL DEFAULT 0,
    [DestinationDepotID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentLineDG] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [ConsignmentLineID] bigint NOT NULL DEFAULT 0,
    [LimitedDGQuantityFlag] int NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [SubsidiaryDGClassID] bigint NOT NULL DEFAULT 0,
    [DGShippingDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [Weight] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestContainer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ContainerID] bigint NOT NULL DEFAULT 0,
    [ContainerNo] nvarchar(255) NOT NULL DEFAULT '',
    [SealNo] nvarchar(255) NOT NULL DEFAULT '',
    [DeHire] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_ManifestExtraCost] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0,
    [Rate] decimal(18,6) NOT NULL DEFAULT 0,
    [Total] decimal(18,6) NOT NULL DEFAULT 0,
    [Override] int NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_ManifestFleet] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [Weight] decimal(18,6) NOT NULL DEFAULT 0,
    [Cubic] decimal(18,6) NOT NULL DEFAULT 0,
    [Items] decimal(18,6) NOT NULL DEFAULT 0,
    [Pallets] decimal(18,6) NOT NULL DEFAULT 0,
    [PalletSpaces] decimal(18,6) NOT NULL DEFAULT 0,
    [Consignments] int NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestDriver] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [MainDriver] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestDeliveryRun] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestDepot] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Manifest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [CarrierInvoiceRef] nvarchar(255) NOT NULL DEFAULT '',
    [CarrierInvoiceID] bigint NOT NULL DEFAULT 0,
    [ManifestNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DateEntered] datetime NULL,
    [CarrierCost] decimal(18,6) NOT NULL DEFAULT 0,
    [FromDepotID] bigint NOT NULL DEFAULT 0,
    [ToDepotID] bigint NOT NULL DEFAULT 0,
    [RouteCodeID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [LabelsVerifiedFlag] int NOT NULL DEFAULT 0,
    [EstStartDateTime] datetime NULL,
    [EstFinishDateTime] datetime NULL,
    [ActStartDateTime] datetime NULL,
    [ActFinishDateTime] datetime NULL,
    [StartOdometer] int NOT NULL DEFAULT 0,
    [FinishOdometer] int NOT NULL DEFAULT 0,
    [VehicleTypeID] bigint NOT NULL DEFAULT 0,
    [LoadTypeID] bigint NOT NULL DEFAULT 0,
    [LoadedBy] nvarchar(255) NOT NULL DEFAULT '',
    [SealNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DriverID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [TruckID] bigint NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [SubcontractorRegNo] nvarchar(255) NOT NULL DEFAULT '',
    [SubcontractorInvoiceRef] nvarchar(255) NOT NULL DEFAULT '',
    [SubcontractorCost] decimal(18,6) NOT NULL DEFAULT 0,
    [CarrierID] bigint NOT NULL DEFAULT 0,
    [Vessel] nvarchar(255) NOT NULL DEFAULT '',
    [Note] nvarchar(max) NOT NULL DEFAULT '',
    [ManifestKilometres] decimal(18,6) NOT NULL DEFAULT 0,
    [ManifestHours] decimal(18,6) NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [FromLocationType] int NOT NULL DEFAULT 0,
    [ToLocationType] int NOT NULL DEFAULT 0,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [OverrideCarrierCost] int NOT NULL DEFAULT 0,
    [OverrideSubCost] int NOT NULL DEFAULT 0,
    [TotalCosts] decimal(18,6) NOT NULL DEFAULT 0,
    [IsParent] int NOT NULL DEFAULT 0,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [BulkSlipPrintNeededFlag] int NOT NULL DEFAULT 0,
    [ChargedHours] decimal(18,6) NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [IsDriverToldStartTime] int NOT NULL DEFAULT 0,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [PrintCount] int NOT NULL DEFAULT 0,
    [SentToCarrierFlag] int NOT NULL DEFAULT 0,
    [ExternalReference] nvarchar(255) NOT NULL DEFAULT '',
    [TotalRevenue] decimal(18,6) NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [ExportedToFleetManager] int NOT NULL DEFAULT 0,
    [CreditorInvoiceID] bigint NOT NULL DEFAULT 0,
    [ScanIntoDepotCompleteFlag] int NOT NULL DEFAULT 0,
    [InvoicedTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [FullyInvoicedFlag] int NOT NULL DEFAULT 0,
    [SPAEmailedFlag] int NOT NULL DEFAULT 0,
    [AltToDepotID] bigint NOT NULL DEFAULT 0,
    [LastActivity] datetime NULL,
    [PDAUserCount] int NOT NULL DEFAULT 0,
    [UserDef1] nvarchar(255) NOT NULL DEFAULT '',
    [TotalRevenueUpdated] datetime NULL,
    [PickListPrintCount] int NOT NULL DEFAULT 0,
    [UserDef2] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [Fleet] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FleetStatusID] bigint NOT NULL DEFAULT 0,
    [FleetNo] nvarchar(255) NOT NULL DEFAULT '',
    [VehicleTypeID] bigint NOT NULL DEFAULT 0,
    [VehicleMakeID] bigint NOT NULL DEFAULT 0,
    [VehicleModelID] bigint NOT NULL DEFAULT 0,
    [RegistrationNo] nvarchar(255) NOT NULL DEFAULT '',
    [RegisteredStateID] bigint NOT NULL DEFAULT 0,
    [InServiceDate] datetime NULL,
    [OutServiceDate] datetime NULL,
    [YearFirstRegistered] int NOT NULL DEFAULT 0,
    [GCM] int NOT NULL DEFAULT 0,
    [GVM] int NOT NULL DEFAULT 0,
    [YearManufacture] int NOT NULL DEFAULT 0,
    [Tare] int NOT NULL DEFAULT 0,
    [FuelTypeID] bigint NOT NULL DEFAULT 0,
    [AccessoryEquipment] nvarchar(255) NOT NULL DEFAULT '',
    [PalletCapacity] int NOT NULL DEFAULT 0,
    [LastOdometerReading] datetime NULL,
    [OdometerIndicated] bigint NOT NULL DEFAULT 0,
    [OdometerActual] bigint NOT NULL DEFAULT 0,
    [OdometerReadingTypeID] bigint NOT NULL DEFAULT 0,
    [AverageKM] int NOT NULL DEFAULT 0,
    [OwningBranchID] bigint NOT NULL DEFAULT 0,
    [OperatingBranchID] bigint NOT NULL DEFAULT 0,
    [FuelCapacity] int NOT NULL DEFAULT 0,
    [ChassisNo] nvarchar(255) NOT NULL DEFAULT '',
    [BodySizeInternalLength] decimal(18,6) NOT NULL DEFAULT 0,
    [BodySizeInternaHeight] decimal(18,6) NOT NULL DEFAULT 0,
    [BodySizeInternaWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [CubicCapacity] decimal(18,6) NOT NULL DEFAULT 0,
    [WeightCapacity] decimal(18,6) NOT NULL DEFAULT 0,
    [LitreCapacity] decimal(18,6) NOT NULL DEFAULT 0,
    [EngineMakeID] bigint NOT NULL DEFAULT 0,
    [EngineNoOnBlock] nvarchar(255) NOT NULL DEFAULT '',
    [EngineModelSeries] nvarchar(255) NOT NULL DEFAULT '',
    [HorsePower] int NOT NULL DEFAULT 0,
    [OpeningIndicatedOdometer] bigint NOT NULL DEFAULT 0,
    [OpeningActualOdometer] bigint NOT NULL DEFAULT 0,
    [PurchaseDate] datetime NULL,
    [PurchasePrice] decimal(18,6) NOT NULL DEFAULT 0,
    [GL_Location] bigint NOT NULL DEFAULT 0,
    [GL_CostCentreID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [RegistrationDueDate] datetime NULL,
    [TankLicenceNo] nvarchar(255) NOT NULL DEFAULT '',
    [TankLicenceDueDate] datetime NULL,
    [SaleDate] datetime NULL,
    [SalePrice] decimal(18,6) NOT NULL DEFAULT 0,
    [InsuranceDueDate] datetime NULL,
    [InsuranceCompanyID] bigint NOT NULL DEFAULT 0,
    [InsuranceValue] decimal(18,6) NOT NULL DEFAULT 0,
    [PolicyNo] nvarchar(255) NOT NULL DEFAULT '',
    [OwnerTypeID] bigint NOT NULL DEFAULT 0,
    [OwnerID] bigint NOT NULL DEFAULT 0,
    [OperatingDepotID] bigint NOT NULL DEFAULT 0,
    [LicenseTypeRequiredID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [UserDef1ID] bigint NOT NULL DEFAULT 0,
    [UserDef2ID] bigint NOT NULL DEFAULT 0,
    [UserDef3ID] bigint NOT NULL DEFAULT 0,
    [AverageKMLitre] decimal(18,6) NOT NULL DEFAULT 0,
    [SleeperEquiped] int NOT NULL DEFAULT 0,
    [FleetGroupID] bigint NOT NULL DEFAULT 0,
    [FleetVehicleNo] bigint NOT NULL DEFAULT 0,
    [SalesAreaID] bigint NOT NULL DEFAULT 0,
    [GPSUnit] nvarchar(255) NOT NULL DEFAULT '',
    [GPSSystemID] bigint NOT NULL DEFAULT 0,
    [NHVRAccreditationFlag] int NOT NULL DEFAULT 0,
    [LabelNo] nvarchar(255) NOT NULL DEFAULT '',
    [CertOfFitnessDate] datetime NULL,
    [MaintenanceFlag] int NOT NULL DEFAULT 0,
    [MaintenanceEntryDate] datetime NULL,
    [MaintenanceExitDate] datetime NULL,
    [MassFlag] int NOT NULL DEFAULT 0,
    [MassEntryDate] datetime NULL,
    [MassExitDate] datetime NULL,
    [ServiceDueDate] datetime NULL,
    [HydrostaticTestingDueDate] datetime NULL,
    [VentValveTestingDueDate] datetime NULL,
    [CustomerFleet] int NOT NULL DEFAULT 0,
    [ExternalVehicleID] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [Fleet_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [FleetNo] nvarchar(255) NOT NULL DEFAULT '',
    [AccessoryEquipment] nvarchar(255) NOT NULL DEFAULT '',
    [EngineModelSeries] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_ConsignmentContainer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PickupDirectFlag] int NOT NULL DEFAULT 0,
    [DropOffDirectFlag] int NOT NULL DEFAULT 0,
    [ReturnOffsiteTypeID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ContainerID] bigint NOT NULL DEFAULT 0,
    [PickupOffsiteTypeID] bigint NOT NULL DEFAULT 0,
    [DehireDueDate] datetime NULL,
    [DirectDeliveryFlag] int NOT NULL DEFAULT 0,
    [PickupSenderID] bigint NOT NULL DEFAULT 0,
    [DropOffReceiverID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentFleet] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentRevenue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [LineTypeID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [RevenueClassificationID] bigint NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [RevenueDate] datetime NULL
)
GO

CREATE TABLE [TMS_ConsignmentDeliveryRun] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [IsPickup] int NOT NULL DEFAULT 0,
    [Sequence] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CNImportExceptions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [LogWhen] datetime NULL,
    [RawDataLine] nvarchar(255) NOT NULL DEFAULT '',
    [ErrorMessage] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentImportExceptionTypeID] bigint NOT NULL DEFAULT 0,
    [IsExceptionCleared] int NOT NULL DEFAULT 0,
    [FileName] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_ConsignmentPallet] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [PalletCompanyID] bigint NOT NULL DEFAULT 0,
    [QtyIn] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyOut] decimal(18,6) NOT NULL DEFAULT 0,
    [PalletTransferNo] nvarchar(255) NOT NULL DEFAULT '',
    [QtyExchange] decimal(18,6) NOT NULL DEFAULT 0,
    [IsManuallyCompleted] int NOT NULL DEFAULT 0,
    [PODID] bigint NOT NULL DEFAULT 0,
    [IsOnPOD] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SenderReceiverDefault] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MandatoryWeightFlag] int NOT NULL DEFAULT 0,
    [SenderID] bigint NOT NULL DEFAULT 0,
    [ReceiverID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [ApplyConMinimumFlag] int NOT NULL DEFAULT 0,
    [DoNotApplyConMinimumFlag] int NOT NULL DEFAULT 0,
    [ApplyHandUnloadFlag] int NOT NULL DEFAULT 0,
    [DoNotApplyHandUnloadFlag] int NOT NULL DEFAULT 0,
    [MandatoryCubicFlag] int NOT NULL DEFAULT 0,
    [ConsolidateInwardConsignments] int NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

-- Number series of consignments and manifests (clsCommonFunctions.GenerateNumber: NumField1 the
-- length, NumField2 the first number, TextField1/TextField2 the table and column, TextField3 the prefix).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'CONSIGNMENT', 'Consignment number', 8, 1, 'TMS_Consignment', 'Consignment_Number', 'CN')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'MANIFEST', 'Manifest number', 6, 1, 'TMS_Manifest', 'ManifestNumber', '')

-- The transport status lists (clsParamVar finds each by its enum value in NumField1):
-- TRACKING_LOCATION e_LocationReferenceType, TRACKING_STATUS e_TrackingStatus,
-- MANIFEST_STATUS e_ManifestStatus, CONSIGN_OPER_STATUS eConsignOperStatus (its Code too, which
-- clsMeterReading looks up).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_LOCATION', 'PICKUP', 'Pickup', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_LOCATION', 'DEST', 'Destination', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_LOCATION', 'DEPOT', 'Depot', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_LOCATION', 'MANIFEST', 'Manifest', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_LOCATION', 'ONFWD', 'On-forwarding', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'PICKUP', 'Pickup', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'PROPOSED', 'Proposed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'READY', 'Ready', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'NOTIFIED', 'Notified', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'ACTIVE', 'Active', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'DELIVERED', 'Delivered', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'COMPLETED', 'Completed', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'CONFIRMED', 'Confirmed', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'POD_REQ', 'POD required', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'NOT_DELIV', 'Not delivered', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'SCHEDULED', 'Scheduled', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'UNABLE_PU', 'Unable to pick up', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'RETURNING', 'Returning', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'PICKED_UP', 'Picked up', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'PU_IN_PROG', 'Pickup in progress', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('TRACKING_STATUS', 'AT_DEPOT', 'At depot', 49)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_STATUS', 'CANCELLED', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_STATUS', 'NEW', 'New', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_STATUS', 'IN_TRANSIT', 'In transit', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_STATUS', 'ARRIVED', 'Arrived', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_STATUS', 'COMPLETED', 'Completed', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '-1', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '0', 'Booked', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '1', 'Scheduled', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '2', 'Confirmed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '3', 'Manifested', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '4', 'Arrived', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '5', 'Delivered', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CONSIGN_OPER_STATUS', '6', 'POD', 6)
GO


-- Area-to-area links (clsAreaToArea: the charge zone, distance and hours between two pickup and
-- delivery areas for the customers linked to it; the delivery date and freight pricing read it).
CREATE TABLE [AreaToArea] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SenderAreaID] bigint NOT NULL DEFAULT 0,
    [ReceiverAreaID] bigint NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [NumberKMs] float NOT NULL DEFAULT 0,
    [NumberHours] float NOT NULL DEFAULT 0,
    [ReciprocalFlag] int NOT NULL DEFAULT 1,
    [Active] int NOT NULL DEFAULT 1,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [AreaToAreaCustomer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AreaToAreaID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0
)
GO

-- Transport: the PDA queues (deliveries, pickups, manifests, pallets, photos, locations), POD and POP,
-- delivery runs, transport packages, consignment and manifest templates, GPS, driver and
-- subcontractor pay, pre-delivery confirmations, odometers, post codes and areas.
CREATE TABLE [BarcodeScanLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Barcode] nvarchar(255) NOT NULL DEFAULT '',
    [ScanDate] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ScanActionID] bigint NOT NULL DEFAULT 0,
    [ManifestQueueID] bigint NOT NULL DEFAULT 0,
    [DepotDockLocationID] bigint NOT NULL DEFAULT 0,
    [ScanQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [IsDraft] int NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ReceiverAreaID] bigint NOT NULL DEFAULT 0,
    [ReceiverDepotID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ConsignmentInvoiceDocument] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [Filename] nvarchar(255) NOT NULL DEFAULT '',
    [FolderName] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [ConsignmentScanFile] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Filename] nvarchar(255) NOT NULL DEFAULT '',
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [DebtorCommsDetails] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AttachFileFormatTypeID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [DeliveryMethodID] bigint NOT NULL DEFAULT 0,
    [EmailTypeID] bigint NOT NULL DEFAULT 0,
    [ExportMailingTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DeliveryChargeAccount] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DeliveryRun] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Active] int NOT NULL DEFAULT 1,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [LastUpdated] datetime NULL,
    [DoNotScheduleFlag] int NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [AutoManifestTimeFrom] datetime NULL,
    [AutoManifestTimeTo] datetime NULL,
    [CutOffTime] datetime NULL,
    [NextDayCutOffFlag] int NOT NULL DEFAULT 0,
    [BusinessDaysInAdvance] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DeliveryRun_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DeliveryRunArea] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [PickupDeliveryAreaID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DeliveryRunDay] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [OffsetDays] int NOT NULL DEFAULT 0,
    [StartTime] datetime NULL
)
GO

CREATE TABLE [DeliveryRunPostCode] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [PostCode] nvarchar(255) NOT NULL DEFAULT '',
    [Suburb] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [DirectoryConfig] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DirectoryTypeID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [DirectoryPath] nvarchar(max) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [MeterReading] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceLineID] bigint NOT NULL DEFAULT 0,
    [LineNumber] int NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Value] nvarchar(255) NOT NULL DEFAULT '',
    [RecordingTypeID] bigint NOT NULL DEFAULT 0,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [CreatedDateTime] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [ValueEnteredDateTime] datetime NULL,
    [ValueEnteredByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_ConsignmentPalletQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [PalletCompanyID] bigint NOT NULL DEFAULT 0,
    [QtyIn] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyOut] decimal(18,6) NOT NULL DEFAULT 0,
    [PalletTransferNo] nvarchar(255) NOT NULL DEFAULT '',
    [QtyExchange] decimal(18,6) NOT NULL DEFAULT 0,
    [IsManuallyCompleted] int NOT NULL DEFAULT 0,
    [PODID] bigint NOT NULL DEFAULT 0,
    [IsOnPOD] int NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_ConsignmentPhotoQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [EventTypeID] int NOT NULL DEFAULT 0,
    [FileName] nvarchar(255) NOT NULL DEFAULT '',
    [FileContent] varbinary(max) NULL,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_DriverExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [POPID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeNotes] nvarchar(max) NOT NULL DEFAULT '',
    [UserID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_LocationLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DeviceID] nvarchar(255) NOT NULL DEFAULT '',
    [UserID] bigint NOT NULL DEFAULT 0,
    [Timestamp] datetime NULL,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [Speed] float NOT NULL DEFAULT 0,
    [Course] float NOT NULL DEFAULT 0,
    [Altitude] float NOT NULL DEFAULT 0,
    [Accuracy] float NOT NULL DEFAULT 0,
    [ServerDatetime] datetime NULL,
    [MachineName] nvarchar(255) NOT NULL DEFAULT '',
    [LocationEventID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_ManifestQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [UpdateType] int NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [WhenQueued] datetime NULL,
    [Processed] int NOT NULL DEFAULT 0,
    [LastError] nvarchar(max) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [PDA_Pickups] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [Notified] bit NOT NULL DEFAULT 0,
    [Pickedup] bit NOT NULL DEFAULT 0,
    [NotPickedUp] bit NOT NULL DEFAULT 0,
    [TailLiftOnPickupFlag] int NOT NULL DEFAULT 0,
    [SideLoaderOnPickupFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_UpdateQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [UserID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [DateSigned] datetime NULL,
    [Arrived] datetime NULL,
    [ReceivedBy] nvarchar(255) NOT NULL DEFAULT '',
    [ConditionID] bigint NOT NULL DEFAULT 0,
    [ConditionNote] nvarchar(max) NOT NULL DEFAULT '',
    [PODReasonID] bigint NOT NULL DEFAULT 0,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [SignatureImage] varbinary(max) NULL,
    [IsAdditionalPOD] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_UpdateQueueItems] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [Barcode] nvarchar(255) NOT NULL DEFAULT '',
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [RemoveFromManifest] bit NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [NotDeliveredReasonID] bigint NOT NULL DEFAULT 0,
    [NotDeliveredReasonNote] nvarchar(max) NOT NULL DEFAULT '',
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [TailLiftOnDeliveryFlag] int NOT NULL DEFAULT 0,
    [SideLoaderOnDeliveryFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PickupDeliveryAreaDepot] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [PickupDeliveryAreaID] bigint NOT NULL DEFAULT 0,
    [IsDefault] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Postcode] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Postcode] nvarchar(255) NOT NULL DEFAULT '',
    [Suburb] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [PostCodeToDeliveryArea] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Suburb] nvarchar(255) NOT NULL DEFAULT '',
    [PostCode] nvarchar(255) NOT NULL DEFAULT '',
    [PickupDeliveryAreaID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PostCodeToDeliveryAreaCustomer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PostCodeToDeliveryAreaID] bigint NOT NULL DEFAULT 0,
    [CustomerGroupID] bigint NOT NULL DEFAULT 0,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [PickupDeliveryAreaID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [RouteLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RouteHeaderID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [RefType] int NOT NULL DEFAULT 0,
    [Distance] decimal(18,6) NOT NULL DEFAULT 0,
    [Sequence] int NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [ServerConsignmentDimensions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ConsignmentLineID] bigint NOT NULL DEFAULT 0,
    [Items] decimal(18,6) NOT NULL DEFAULT 0,
    [Pallets] decimal(18,6) NOT NULL DEFAULT 0,
    [Weight] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [Cubic] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [PrintLabelsFlag] int NOT NULL DEFAULT 0,
    [CNItemLineID] int NOT NULL DEFAULT 0,
    [ServerQueueID] int NOT NULL DEFAULT 0,
    [IsDeletionFlag] int NOT NULL DEFAULT 0,
    [LineReference] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [ServerConsignmentNewLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LineNumber] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ServerConsignmentLineID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [ProdAltUOMID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [ServerQueueID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SubcontractorPaymentDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorPaymentHeaderID] bigint NOT NULL DEFAULT 0,
    [WorkingDate] datetime NULL,
    [WorkingHours] float NOT NULL DEFAULT 0,
    [HourlyRate] decimal(18,6) NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [LineNotes] nvarchar(max) NOT NULL DEFAULT '',
    [LineTotalCost] nvarchar(255) NOT NULL DEFAULT '',
    [Override] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SubcontractorPaymentHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PaymentNo] nvarchar(255) NOT NULL DEFAULT '',
    [PaymentDate] datetime NULL,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [HourlyRate] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [TotalDeliveryHours] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalPickupHours] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalDeliveryCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalPickupCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [NetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalTax] decimal(18,6) NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [Printed] int NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CNPreDelivery] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConfirmationResultID] bigint NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [BookedWith] nvarchar(255) NOT NULL DEFAULT '',
    [BookinDate] datetime NULL
)
GO

CREATE TABLE [TMS_CNPreDeliveryLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNPreDeliveryID] bigint NOT NULL DEFAULT 0,
    [ConfirmedDeliveryDate] datetime NULL,
    [Notes] nvarchar(max) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_CNQuote] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Consignment_Number] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_CNQuoteExtraCharge] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Priority] int NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [FixedAmount] float NOT NULL DEFAULT 0,
    [Rate] float NOT NULL DEFAULT 0,
    [TaxAmount] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [Total] float NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NOT NULL DEFAULT '',
    [Override] int NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [AutoPopulated] int NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] int NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CommodityDebtor] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [BlockUse] int NOT NULL DEFAULT 0,
    [AllowUse] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentBCTI] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [BCTI_ProposedAmt] float NOT NULL DEFAULT 0,
    [BCTI_PaymentAmt] float NOT NULL DEFAULT 0,
    [BCTI_InvoiceDate] datetime NULL,
    [BCTI_FileDate] datetime NULL,
    [BCTI_Reference] nvarchar(255) NOT NULL DEFAULT '',
    [BCTI_InvoiceNo] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignCreditID] bigint NOT NULL DEFAULT 0,
    [Reconciled] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentBookingReferences] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [BookingReference] nvarchar(255) NOT NULL DEFAULT '',
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentChangeLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [DateSent] datetime NULL,
    [NotSent] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ConsignmentStatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentCostUpload] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Charges] float NOT NULL DEFAULT 0,
    [UploadDateTime] datetime NULL,
    [InvoiceNo] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentNo] nvarchar(255) NOT NULL DEFAULT '',
    [Reversed] int NOT NULL DEFAULT 0,
    [SubcontractorCode] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_ConsignmentExternalTracking] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [Barcode] nvarchar(255) NOT NULL DEFAULT '',
    [Status] nvarchar(255) NOT NULL DEFAULT '',
    [MilestoneDate] datetime NULL,
    [ETA] datetime NULL
)
GO

CREATE TABLE [TMS_ConsignmentNumber] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ConsignmentNumber] nvarchar(255) NOT NULL DEFAULT '',
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [StatusChangedBy] bigint NOT NULL DEFAULT 0,
    [WrittenBy] bigint NOT NULL DEFAULT 0,
    [WrittenTxnDate] datetime NULL
)
GO

CREATE TABLE [TMS_ConsignmentPhotos] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [EventTypeID] int NOT NULL DEFAULT 0,
    [FileName] nvarchar(255) NOT NULL DEFAULT '',
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Pickup_Monday] int NOT NULL DEFAULT 0,
    [Pickup_Tuesday] int NOT NULL DEFAULT 0,
    [Pickup_Wednesday] int NOT NULL DEFAULT 0,
    [Pickup_Thursday] int NOT NULL DEFAULT 0,
    [Pickup_Friday] int NOT NULL DEFAULT 0,
    [Pickup_Saturday] int NOT NULL DEFAULT 0,
    [Pickup_Sunday] int NOT NULL DEFAULT 0,
    [AutoCreate] int NOT NULL DEFAULT 0,
    [AutoCreate_StartDate] datetime NULL,
    [AutoCreate_EndDate] datetime NULL,
    [AutoCreate_DaysPriorToPickup] int NOT NULL DEFAULT 0,
    [Consignment_Number] nvarchar(255) NOT NULL DEFAULT '',
    [Consignment_Reference] nvarchar(255) NOT NULL DEFAULT '',
    [Consignment_Date] datetime NULL,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [CustomerReference] nvarchar(255) NOT NULL DEFAULT '',
    [SenderID] bigint NOT NULL DEFAULT 0,
    [SenderManAddress] int NOT NULL DEFAULT 0,
    [SenderAddressID] bigint NOT NULL DEFAULT 0,
    [SenderName] nvarchar(255) NOT NULL DEFAULT '',
    [SenderContactName] nvarchar(255) NOT NULL DEFAULT '',
    [SenderTelephoneNo] nvarchar(255) NOT NULL DEFAULT '',
    [SenderAreaID] bigint NOT NULL DEFAULT 0,
    [PickupFlag] int NOT NULL DEFAULT 0,
    [PickupDate] datetime NULL,
    [PickupTimeFrom] datetime NULL,
    [PickupTimeTo] datetime NULL,
    [ReceiverID] bigint NOT NULL DEFAULT 0,
    [ReceiverManAddress] int NOT NULL DEFAULT 0,
    [ReceiverAddressID] bigint NOT NULL DEFAULT 0,
    [ReceiverName] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverContactName] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverTelephoneNo] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverAreaID] bigint NOT NULL DEFAULT 0,
    [DeliveryFlag] int NOT NULL DEFAULT 0,
    [DeliveryDate] datetime NULL,
    [DeliveryTimeFrom] datetime NULL,
    [DeliveryTimeTo] datetime NULL,
    [ActualDeliveryDate] datetime NULL,
    [ActualDeliveryTime] datetime NULL,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [PhysicalStatusID] bigint NOT NULL DEFAULT 0,
    [Instructions] nvarchar(max) NOT NULL DEFAULT '',
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [SalesmanID] bigint NOT NULL DEFAULT 0,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [PODRequiredFlag] int NOT NULL DEFAULT 0,
    [TransportModeID] bigint NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGShippingDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGPAckGroupID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [OrgSubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [OverrideSubTotal] int NOT NULL DEFAULT 0,
    [ExtraCharges] decimal(18,6) NOT NULL DEFAULT 0,
    [Tax] decimal(18,6) NOT NULL DEFAULT 0,
    [Total] decimal(18,6) NOT NULL DEFAULT 0,
    [Note] nvarchar(max) NOT NULL DEFAULT '',
    [Forwarding_PreforwarderID] bigint NOT NULL DEFAULT 0,
    [Forwarding_OnforwarderID] bigint NOT NULL DEFAULT 0,
    [Forwarding_PreforwardingReference] nvarchar(255) NOT NULL DEFAULT '',
    [Forwarding_OnforwardingReference] nvarchar(255) NOT NULL DEFAULT '',
    [InsurerOfGoods] nvarchar(255) NOT NULL DEFAULT '',
    [InsuredValue] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [AutoPickup] int NOT NULL DEFAULT 0,
    [AutoDelivery] int NOT NULL DEFAULT 0,
    [CubicWeight] float NOT NULL DEFAULT 0,
    [ChargeWeight] float NOT NULL DEFAULT 0,
    [CubicOnForwardWeight] float NOT NULL DEFAULT 0,
    [ChargeOnForwardWeight] float NOT NULL DEFAULT 0,
    [CustomerManAddress] int NOT NULL DEFAULT 0,
    [CustomerAddress] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerContactName] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerName] nvarchar(255) NOT NULL DEFAULT '',
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [CNQuoteID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [ConsignImported] int NOT NULL DEFAULT 0,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [PickupDepotID] bigint NOT NULL DEFAULT 0,
    [DeliveryDepotID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentTemplateExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Priority] int NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [FixedAmount] float NOT NULL DEFAULT 0,
    [Rate] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [TaxAmount] float NOT NULL DEFAULT 0,
    [Total] float NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NOT NULL DEFAULT '',
    [Override] int NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [AutoPopulated] int NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] int NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ConsignmentTemplateLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NOT NULL DEFAULT '',
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [Items] decimal(18,6) NOT NULL DEFAULT 0,
    [Pallets] decimal(18,6) NOT NULL DEFAULT 0,
    [PalletTypeID] bigint NOT NULL DEFAULT 0,
    [PalletSpaces] decimal(18,6) NOT NULL DEFAULT 0,
    [Weight] float NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [Cubic] float NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargingMethodID] bigint NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeFixedAmt] decimal(18,6) NOT NULL DEFAULT 0,
    [MinChargeAmt] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [LineTax] float NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NOT NULL DEFAULT '',
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGShippingDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [DGPackTypeDesc] nvarchar(255) NOT NULL DEFAULT '',
    [DGNumberOfPacks] int NOT NULL DEFAULT 0,
    [DGQty] float NOT NULL DEFAULT 0,
    [DG_UOMID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [DGFreightFlag] int NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [DeclaredItems] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredPallets] decimal(18,6) NOT NULL DEFAULT 0,
    [DeclaredWeight] float NOT NULL DEFAULT 0,
    [DeclaredWidth] float NOT NULL DEFAULT 0,
    [DeclaredLength] float NOT NULL DEFAULT 0,
    [DeclaredHeight] float NOT NULL DEFAULT 0,
    [DeclaredCubic] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_Container] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ContainerTypeID] bigint NOT NULL DEFAULT 0,
    [ContainerNo] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [Active] int NOT NULL DEFAULT 1,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [Weight] bigint NOT NULL DEFAULT 0,
    [CustomerContainer] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ContainerTracking] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ContainerID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ArrivedDate] datetime NULL,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_DriverDocument] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [FileName] nvarchar(255) NOT NULL DEFAULT '',
    [DisplayFileName] nvarchar(255) NOT NULL DEFAULT '',
    [WhenAdded] datetime NULL,
    [AddedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_DriverPayment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PaymentNo] nvarchar(255) NOT NULL DEFAULT '',
    [PaymentDate] datetime NULL,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [RunsheetID] bigint NOT NULL DEFAULT 0,
    [OperatingDepotID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [Amount] float NOT NULL DEFAULT 0,
    [Remarks] nvarchar(255) NOT NULL DEFAULT '',
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [TMS_DriverPaymtDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DriverPaymtHeaderID] bigint NOT NULL DEFAULT 0,
    [WorkingDate] datetime NULL,
    [WorkingHours] float NOT NULL DEFAULT 0,
    [LineNotes] nvarchar(max) NOT NULL DEFAULT '',
    [HourlyRate] float NOT NULL DEFAULT 0,
    [LineTotalCost] nvarchar(255) NOT NULL DEFAULT '',
    [TypeID] bigint NOT NULL DEFAULT 0,
    [Override] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_DriverPaymtHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PaymentNo] nvarchar(255) NOT NULL DEFAULT '',
    [PaymentDate] datetime NULL,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [HourlyRate] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalDeliveryHours] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalPickupHours] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalDeliveryCost] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalPickupCost] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [StatusID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [Printed] int NOT NULL DEFAULT 0,
    [NetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalTax] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_DriverRoute] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [ManifestLineID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ItemNo] int NOT NULL DEFAULT 0,
    [OrderPosition] int NOT NULL DEFAULT 0,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [TMS_FreightTypeProfile] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [DGShippingDesc] nvarchar(255) NOT NULL DEFAULT '',
    [Weight] decimal(18,6) NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_GPSConsignment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GPSConsignmentID] nvarchar(255) NOT NULL DEFAULT '',
    [GPSUnitID] nvarchar(255) NOT NULL DEFAULT '',
    [GPSStatus] nvarchar(255) NOT NULL DEFAULT '',
    [GPSText] nvarchar(max) NOT NULL DEFAULT '',
    [GPSJobFound] int NOT NULL DEFAULT 0,
    [GPSDateTime] datetime NULL,
    [LANTAVIAJobFound] int NOT NULL DEFAULT 0,
    [LANTAVIATrackingID] bigint NOT NULL DEFAULT 0,
    [LANTAVIAConsignmentID] bigint NOT NULL DEFAULT 0,
    [LANTAVIAManifestID] bigint NOT NULL DEFAULT 0,
    [LANTAVIAChangedDate] datetime NULL,
    [ICSGPSRequest] nvarchar(255) NOT NULL DEFAULT '',
    [ICSGPSRequestDate] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [GPSFleetID] bigint NOT NULL DEFAULT 0,
    [LANTAVIAFleetID] bigint NOT NULL DEFAULT 0,
    [LANTAVIAUnitID] nvarchar(255) NOT NULL DEFAULT '',
    [GPSVehicle] nvarchar(255) NOT NULL DEFAULT '',
    [GPSDriver] nvarchar(255) NOT NULL DEFAULT '',
    [LANTAVIAOrderPosition] int NOT NULL DEFAULT 0,
    [GPSOrderPosition] int NOT NULL DEFAULT 0,
    [Processed] int NOT NULL DEFAULT 0,
    [ICSGPSSystemID] bigint NOT NULL DEFAULT 0,
    [GPSStartTime] datetime NULL,
    [GPSPickupTime] datetime NULL,
    [GPSCompleteTime] datetime NULL,
    [PODRequested] datetime NULL,
    [PODObtained] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_GPSDriver] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [GPSDriverID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestActivity] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [LastUpdated] datetime NULL,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [DurationDay] decimal(18,6) NOT NULL DEFAULT 0,
    [DurationHour] decimal(18,6) NOT NULL DEFAULT 0,
    [DurationMinute] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_ManifestConsignmentCost] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [Cost] float NOT NULL DEFAULT 0,
    [Override] int NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [ManifestRevenue] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestLineNotDeliveredReason] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestLineID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [ReasonNote] nvarchar(max) NOT NULL DEFAULT '',
    [CreatedDateTime] datetime NULL,
    [CreatedUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Pickup_Monday] int NOT NULL DEFAULT 0,
    [Pickup_Tuesday] int NOT NULL DEFAULT 0,
    [Pickup_Wednesday] int NOT NULL DEFAULT 0,
    [Pickup_Thursday] int NOT NULL DEFAULT 0,
    [Pickup_Friday] int NOT NULL DEFAULT 0,
    [Pickup_Saturday] int NOT NULL DEFAULT 0,
    [Pickup_Sunday] int NOT NULL DEFAULT 0,
    [AutoCreate] int NOT NULL DEFAULT 0,
    [AutoCreate_StartDate] datetime NULL,
    [AutoCreate_EndDate] datetime NULL,
    [AutoCreate_DaysPriorToPickup] int NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [FromDepotID] bigint NOT NULL DEFAULT 0,
    [ToDepotID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [RouteCodeID] bigint NOT NULL DEFAULT 0,
    [VehicleTypeID] bigint NOT NULL DEFAULT 0,
    [LoadTypeID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [TruckID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [CarrierID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManifestTimes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [TimeTypeID] bigint NOT NULL DEFAULT 0,
    [EstStartTime] datetime NULL,
    [EstEndTime] datetime NULL
)
GO

CREATE TABLE [TMS_Odometer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [InstallDate] datetime NULL,
    [InstallOdomKms] int NOT NULL DEFAULT 0,
    [Offset] int NOT NULL DEFAULT 0,
    [RetiredDate] datetime NULL,
    [RetireOdomKms] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_OdometerReading] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [ReadDate] datetime NULL,
    [IndicatedOdomKms] int NOT NULL DEFAULT 0,
    [ActualOdomKms] int NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [Confirmed] int NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_POD] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [DateSigned] datetime NULL,
    [ReceivedBy] nvarchar(255) NOT NULL DEFAULT '',
    [ConditionID] bigint NOT NULL DEFAULT 0,
    [ConditionNote] nvarchar(max) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DateArrived] datetime NULL,
    [PDAUID] nvarchar(255) NOT NULL DEFAULT '',
    [PODReasonID] bigint NOT NULL DEFAULT 0,
    [SignatureImage] varbinary(max) NULL,
    [Lat] float NOT NULL DEFAULT 0,
    [Long] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_POD_CNItemLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PODID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [ManifestLineID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_POP] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [ReasonNote] nvarchar(max) NOT NULL DEFAULT '',
    [Lat] float NOT NULL DEFAULT 0,
    [Long] float NOT NULL DEFAULT 0,
    [Signature] varbinary(max) NULL,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DateTime] datetime NULL,
    [DateArrived] datetime NULL,
    [ProcessedDatetime] datetime NULL,
    [TransportPackageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_POP_CNItemLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestLineID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [TailLiftOnPickupFlag] int NOT NULL DEFAULT 0,
    [SideLoaderOnPickupFlag] int NOT NULL DEFAULT 0,
    [ProcessedDatetime] datetime NULL,
    [ReasonNote] nvarchar(max) NOT NULL DEFAULT '',
    [POPID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_PreDeliveryConfirmation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [ManifestStartDate] datetime NULL,
    [ManifestFinishDate] datetime NULL,
    [ConsignmentDeliveryDate] datetime NULL,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [BookedWith] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_PreDeliveryConfirmationLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PreDeliveryConfirmationID] bigint NOT NULL DEFAULT 0,
    [ReferenceTableID] bigint NOT NULL DEFAULT 0,
    [ReferenceTableTypeID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [ConfirmResultID] bigint NOT NULL DEFAULT 0,
    [ConfirmedDeliveryDate] datetime NULL,
    [AttemptNumber] int NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [ResultCode] nvarchar(255) NOT NULL DEFAULT '',
    [ResultEnumValue] decimal(18,6) NOT NULL DEFAULT 0,
    [DateInManifestRange] datetime NULL
)
GO

CREATE TABLE [TMS_QAAnswer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceType] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [VehicleTypeID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [QuestionSetID] bigint NOT NULL DEFAULT 0,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [AnswerTime] datetime NULL,
    [SignatureImage] varbinary(max) NULL,
    [TripPlanID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_QAAnswerLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QAAnswerID] bigint NOT NULL DEFAULT 0,
    [QuestionSetLineID] bigint NOT NULL DEFAULT 0,
    [QuestionSetLineNo] int NOT NULL DEFAULT 0,
    [SpawnedFromQuestionID] bigint NOT NULL DEFAULT 0,
    [QuestionID] bigint NOT NULL DEFAULT 0,
    [Question] nvarchar(255) NOT NULL DEFAULT '',
    [AnswerType] int NOT NULL DEFAULT 0,
    [AnswerText] nvarchar(max) NOT NULL DEFAULT '',
    [AnswerNumber] decimal(18,6) NOT NULL DEFAULT 0,
    [DisplayOrder] int NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [AnswerReferenceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_SubcontractorCommodity] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [MinQuantity] float NOT NULL DEFAULT 0,
    [MaxQuantity] float NOT NULL DEFAULT 0,
    [PreferredCarrierFlag] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_SubcontractorCommodityCombination] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorCommodityID] bigint NOT NULL DEFAULT 0,
    [CommodityID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_SubcontractorInvoiceUpload] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorCode] nvarchar(255) NOT NULL DEFAULT '',
    [InvoiceNo] nvarchar(255) NOT NULL DEFAULT '',
    [UploadDateTime] datetime NULL,
    [ManifestNo] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentNo] nvarchar(255) NOT NULL DEFAULT '',
    [Charges] decimal(18,6) NOT NULL DEFAULT 0,
    [Processed] int NOT NULL DEFAULT 0,
    [Reversed] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_SubcontractorManifestImport] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorCode] nvarchar(255) NOT NULL DEFAULT '',
    [ManifestNo] nvarchar(255) NOT NULL DEFAULT '',
    [InvoiceNo] nvarchar(255) NOT NULL DEFAULT '',
    [Cost] decimal(18,6) NOT NULL DEFAULT 0,
    [UploadDateTime] datetime NULL
)
GO

CREATE TABLE [TMS_SubcontractorZoneLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubcontractorZoneID] bigint NOT NULL DEFAULT 0,
    [PostCodeID] bigint NOT NULL DEFAULT 0,
    [DepotCode] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_TransportPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PackageNumber] nvarchar(255) NOT NULL DEFAULT '',
    [FromDepotID] bigint NOT NULL DEFAULT 0,
    [ToDepotID] bigint NOT NULL DEFAULT 0,
    [PickupAddressID] bigint NOT NULL DEFAULT 0,
    [PickupAreaID] bigint NOT NULL DEFAULT 0,
    [DestinationAddressID] bigint NOT NULL DEFAULT 0,
    [DestinationAreaID] bigint NOT NULL DEFAULT 0,
    [WhenCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [ContainerID] bigint NOT NULL DEFAULT 0,
    [PackageTypeID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [FleetID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [DeliverAsPackage] int NOT NULL DEFAULT 0,
    [ExternalCommodityID] bigint NOT NULL DEFAULT 0,
    [BookingReference] nvarchar(255) NOT NULL DEFAULT '',
    [CNItemLineID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_TransportPackageAudit] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [ActionID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [DateChanged] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [SourceID] bigint NOT NULL DEFAULT 0,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [VersionNumber] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [TMS_TransportPackageLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [PrevPlanningID] bigint NOT NULL DEFAULT 0,
    [IsScanned] int NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_TransportPackageManifestLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TransportPackageID] bigint NOT NULL DEFAULT 0,
    [ManifestLineID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WebConsignmentField] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [ConsignmentFieldID] bigint NOT NULL DEFAULT 0
)
GO

-- The orders, purchases, creditor invoices and warehouse charges that the transport classes read and write.
CREATE TABLE [CRM_Notes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssignedToUserID] bigint NOT NULL DEFAULT 0,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [CodeID] bigint NOT NULL DEFAULT 0,
    [CompletionDate] datetime NULL,
    [Contact] nvarchar(255) NOT NULL DEFAULT '',
    [CreatedByUserID] bigint NOT NULL DEFAULT 0,
    [CreatedDateTime] datetime NULL,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [Detail] nvarchar(255) NOT NULL DEFAULT '',
    [DocReferenceID] bigint NOT NULL DEFAULT 0,
    [DocReferenceType] int NOT NULL DEFAULT 0,
    [FollowupDate] datetime NULL,
    [IsProspect] int NOT NULL DEFAULT 0,
    [LastReminder] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUpdatedByUserID] bigint NOT NULL DEFAULT 0,
    [ManagerID] bigint NOT NULL DEFAULT 0,
    [NextDueDate] datetime NULL,
    [NotesTypeID] bigint NOT NULL DEFAULT 0,
    [PreviousTaskID] bigint NOT NULL DEFAULT 0,
    [ProgressionStatusID] bigint NOT NULL DEFAULT 0,
    [ProspectID] bigint NOT NULL DEFAULT 0,
    [RecurrenceFlag] int NOT NULL DEFAULT 0,
    [RecurrenceInterval] int NOT NULL DEFAULT 0,
    [RecurrenceIntervalID] bigint NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TxnDate] datetime NULL,
    [TxnNo] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [FMS_CreditorInvoice] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AdjustNoteFlag] int NOT NULL DEFAULT 0,
    [AdjustNoteInvoiceID] bigint NOT NULL DEFAULT 0,
    [ApprovedbyID] bigint NOT NULL DEFAULT 0,
    [BasCategoryID] bigint NOT NULL DEFAULT 0,
    [BasGSTFreeAmount] float NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [Discount] float NOT NULL DEFAULT 0,
    [DocReferenceID] bigint NOT NULL DEFAULT 0,
    [DocReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [DoNotApplyTax] int NOT NULL DEFAULT 0,
    [DoNotBackCalcTax] int NOT NULL DEFAULT 0,
    [DueDate] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [ExchangeRate] float NOT NULL DEFAULT 0,
    [FlagField1] int NOT NULL DEFAULT 0,
    [FlagField2] int NOT NULL DEFAULT 0,
    [FlagField3] int NOT NULL DEFAULT 0,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [GrossAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceDate] datetime NULL,
    [InvoiceDoc] nvarchar(255) NOT NULL DEFAULT '',
    [InvoiceNo] nvarchar(255) NOT NULL DEFAULT '',
    [InvoicePrinted] int NOT NULL DEFAULT 0,
    [InvoiceRef] nvarchar(255) NOT NULL DEFAULT '',
    [InvoiceUpdated] int NOT NULL DEFAULT 0,
    [IsDistributed] int NOT NULL DEFAULT 0,
    [IsNegativeGSTFree] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [NettAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [NumField1] float NOT NULL DEFAULT 0,
    [NumField2] float NOT NULL DEFAULT 0,
    [PaymentApprovedFlag] int NOT NULL DEFAULT 0,
    [PaymentHoldID] bigint NOT NULL DEFAULT 0,
    [PurchaseCreditID] bigint NOT NULL DEFAULT 0,
    [PurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [PurchaseOrderNo_FreeText] nvarchar(max) NOT NULL DEFAULT '',
    [RecipientCreated] bigint NOT NULL DEFAULT 0,
    [ReconciliatedFlag] int NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TaxAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NOT NULL DEFAULT '',
    [TextField2] nvarchar(255) NOT NULL DEFAULT '',
    [WhenApproved] datetime NULL
)
GO

CREATE TABLE [FMS_CreditorInvoiceManifest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [CreditorInvoiceID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderNo] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierSenderReceiverID] bigint NOT NULL DEFAULT 0,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [OrderTypeID] bigint NOT NULL DEFAULT 0,
    [BackOrderNo] nvarchar(255) NOT NULL DEFAULT '',
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [SupplierName] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverName] nvarchar(255) NOT NULL DEFAULT '',
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [OrderDate] datetime NULL,
    [SupplierContact] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierTelephone] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierFax] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverContact] nvarchar(255) NOT NULL DEFAULT '',
    [DateWanted] datetime NULL,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [DeliveryDocketNo] nvarchar(255) NOT NULL DEFAULT '',
    [AuthorisedByID] bigint NOT NULL DEFAULT 0,
    [Instructions] nvarchar(max) NOT NULL DEFAULT '',
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalExtraCharges] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [OrderNotes] nvarchar(max) NOT NULL DEFAULT '',
    [SalesOrderID] bigint NOT NULL DEFAULT 0,
    [AllowBackorderFlag] int NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [ReceiptDate] datetime NULL,
    [ReceiptedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [ActualReceiptDate] datetime NULL,
    [ReceiptNotes] nvarchar(max) NOT NULL DEFAULT '',
    [IncotermID] bigint NOT NULL DEFAULT 0,
    [BuyExchangeRateOrig] float NOT NULL DEFAULT 0,
    [BuyExchangeRate] float NOT NULL DEFAULT 0,
    [OrigCurrencyID] bigint NOT NULL DEFAULT 0,
    [SupplierManFlag] int NOT NULL DEFAULT 0,
    [SupplierAddressID] bigint NOT NULL DEFAULT 0,
    [ReceiverManFlag] int NOT NULL DEFAULT 0,
    [ReceiverAddressID] bigint NOT NULL DEFAULT 0,
    [ReceiverTelephone] nvarchar(255) NOT NULL DEFAULT '',
    [AllowEarlyFlag] int NOT NULL DEFAULT 0,
    [ShipVia] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [ETADate] datetime NULL,
    [LocalSubTotal] float NOT NULL DEFAULT 0,
    [LocalTotalExtraCharges] float NOT NULL DEFAULT 0,
    [LocalTax] float NOT NULL DEFAULT 0,
    [LocalTotalAmount] float NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [OverseasOrder] int NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [MaxNumberUsed] int NOT NULL DEFAULT 0,
    [ExtMovementFlag] int NOT NULL DEFAULT 0,
    [ExportedDate] datetime NULL,
    [CostsNotUpdated] int NOT NULL DEFAULT 0,
    [CostPort] nvarchar(255) NOT NULL DEFAULT '',
    [PaymentTermsID] bigint NOT NULL DEFAULT 0,
    [IsReCalcExchangeRate] int NOT NULL DEFAULT 0,
    [ExpectedCartons] decimal(18,6) NOT NULL DEFAULT 0,
    [AllowReceiptByCarton] int NOT NULL DEFAULT 0,
    [TotalCartons] int NOT NULL DEFAULT 0,
    [StockReportedFlag] int NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [PostProcessed] nvarchar(255) NOT NULL DEFAULT '',
    [UpdateDateTimeOffset] datetime NULL,
    [AssignedToID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderCostUpdate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UpdateNo] nvarchar(255) NOT NULL DEFAULT '',
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderCostUpdateExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderCostUpdateID] bigint NOT NULL DEFAULT 0,
    [CreditorInvoiceID] bigint NOT NULL DEFAULT 0,
    [ExtraChargeID] bigint NOT NULL DEFAULT 0,
    [ChargeAmount] float NOT NULL DEFAULT 0,
    [ApportionMethodID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderCostUpdateLineExtraCharge] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderCostUpdateID] bigint NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] bigint NOT NULL DEFAULT 0,
    [PurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [ProductCost] float NOT NULL DEFAULT 0,
    [ExtraChargeID] bigint NOT NULL DEFAULT 0,
    [ManualOverrideFlag] int NOT NULL DEFAULT 0,
    [ProductCostPerc] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NOT NULL DEFAULT '',
    [ChargePriority] int NOT NULL DEFAULT 0,
    [ChargeQuantity] int NOT NULL DEFAULT 0,
    [ChargeTaxID] bigint NOT NULL DEFAULT 0,
    [TaxRate] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [ChargeTotal] float NOT NULL DEFAULT 0,
    [ManualOverride] int NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [LocalChargeTotal] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [QtyOrdered] float NOT NULL DEFAULT 0,
    [ProductUOMID] bigint NOT NULL DEFAULT 0,
    [SOHQtyOrdered] float NOT NULL DEFAULT 0,
    [QtyConfirmed] float NOT NULL DEFAULT 0,
    [SOHQtyConfirmed] float NOT NULL DEFAULT 0,
    [QtyReceived] float NOT NULL DEFAULT 0,
    [SOHQtyReceived] float NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [OriginalDate] datetime NULL,
    [ShippingDate] datetime NULL,
    [LineStatusID] bigint NOT NULL DEFAULT 0,
    [ETADate] datetime NULL,
    [PurchaseCategoryID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [ManufactJobID] bigint NOT NULL DEFAULT 0,
    [UnitCost] float NOT NULL DEFAULT 0,
    [OrigUnitCost] float NOT NULL DEFAULT 0,
    [OrigPurchaseOrderLineID] bigint NOT NULL DEFAULT 0,
    [LineExtendedCost] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [JobExtMovementID] bigint NOT NULL DEFAULT 0,
    [LocalUnitCost] float NOT NULL DEFAULT 0,
    [LocalExtendedCost] float NOT NULL DEFAULT 0,
    [QtyBackOrder] float NOT NULL DEFAULT 0,
    [ExciseID] bigint NOT NULL DEFAULT 0,
    [ExciseUnit] float NOT NULL DEFAULT 0,
    [ExciseRate] float NOT NULL DEFAULT 0,
    [ManualPrice] int NOT NULL DEFAULT 0,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [PromotionPriceID] bigint NOT NULL DEFAULT 0,
    [PurchaseRequestLineID] bigint NOT NULL DEFAULT 0,
    [PromoDiscValue] float NOT NULL DEFAULT 0,
    [CurrentStockOnHand] float NOT NULL DEFAULT 0,
    [ServiceJobID] bigint NOT NULL DEFAULT 0,
    [LocalLandedUnitCost] decimal(18,6) NOT NULL DEFAULT 0,
    [SalesOrderID] bigint NOT NULL DEFAULT 0,
    [PackageTypeID] bigint NOT NULL DEFAULT 0,
    [ImportDutyPct] float NOT NULL DEFAULT 0,
    [PurchaseFreightPct] float NOT NULL DEFAULT 0,
    [ImportDutyAmtLocal] float NOT NULL DEFAULT 0,
    [PurchaseFreightAmtLocal] float NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NOT NULL DEFAULT '',
    [SpecialPriceFlag] int NOT NULL DEFAULT 0,
    [DiscountAmount] float NOT NULL DEFAULT 0,
    [DiscountPerc] float NOT NULL DEFAULT 0,
    [DiscountedUnitCost] float NOT NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NOT NULL DEFAULT '',
    [WarehouseStockOnHand] decimal(18,6) NOT NULL DEFAULT 0,
    [Batched] int NOT NULL DEFAULT 0,
    [GUID] uniqueidentifier NOT NULL DEFAULT (NEWID()),
    [StockOrderID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderNo] nvarchar(255) NOT NULL DEFAULT '',
    [BackOrderNo] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerReference] nvarchar(255) NOT NULL DEFAULT '',
    [OrderDate] datetime NULL,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [ProspectID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [CustomerPickupFlag] int NOT NULL DEFAULT 0,
    [DestinationID] bigint NOT NULL DEFAULT 0,
    [DestinationManAddress] int NOT NULL DEFAULT 0,
    [DestinationAddressID] bigint NOT NULL DEFAULT 0,
    [DestinationAreaID] bigint NOT NULL DEFAULT 0,
    [DestinationName] nvarchar(255) NOT NULL DEFAULT '',
    [DestinationContactName] nvarchar(255) NOT NULL DEFAULT '',
    [DestinationTelephoneNo] nvarchar(255) NOT NULL DEFAULT '',
    [DeliveryDate] datetime NULL,
    [DeliveryTimeFrom] datetime NULL,
    [DeliveryTimeTo] datetime NULL,
    [DeliveryFlag] int NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [DispatchBinID] bigint NOT NULL DEFAULT 0,
    [OperationalStatusID] bigint NOT NULL DEFAULT 0,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [OrderPrinted] int NOT NULL DEFAULT 0,
    [DespatchDockedPrinted] int NOT NULL DEFAULT 0,
    [SubTotal] float NOT NULL DEFAULT 0,
    [TotalExtraCharges] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [LocalSubTotal] float NOT NULL DEFAULT 0,
    [LocalTotalExtraCharges] float NOT NULL DEFAULT 0,
    [LocalTax] float NOT NULL DEFAULT 0,
    [LocalTotalAmount] float NOT NULL DEFAULT 0,
    [ExciseDutyAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [IsExciseExempt] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [SalesmanID] bigint NOT NULL DEFAULT 0,
    [SalesAreaID] bigint NOT NULL DEFAULT 0,
    [TaxExemptFlag] int NOT NULL DEFAULT 0,
    [TaxExempt] nvarchar(255) NOT NULL DEFAULT '',
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [CarrierID] bigint NOT NULL DEFAULT 0,
    [CreditStock] int NOT NULL DEFAULT 0,
    [IsDirectInvoice] int NOT NULL DEFAULT 0,
    [IsCreditNote] int NOT NULL DEFAULT 0,
    [QuoteID] bigint NOT NULL DEFAULT 0,
    [CreditInvoiceID] bigint NOT NULL DEFAULT 0,
    [CreditReasonID] bigint NOT NULL DEFAULT 0,
    [Instructions] nvarchar(max) NOT NULL DEFAULT '',
    [DespatchDate] datetime NULL,
    [InvoiceDate] datetime NULL,
    [TaxTypeID] bigint NOT NULL DEFAULT 0,
    [SalesOrderID] bigint NOT NULL DEFAULT 0,
    [AllowPartialBackorders] int NOT NULL DEFAULT 0,
    [DeliveryRequired] int NOT NULL DEFAULT 0,
    [AssignedToID] bigint NOT NULL DEFAULT 0,
    [Operator] nvarchar(255) NOT NULL DEFAULT '',
    [DespatchedByID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [NumField1] bigint NOT NULL DEFAULT 0,
    [NumField2] bigint NOT NULL DEFAULT 0,
    [FlagField1] int NOT NULL DEFAULT 0,
    [FlagField2] int NOT NULL DEFAULT 0,
    [ConsignmentReference] nvarchar(255) NOT NULL DEFAULT '',
    [BulkPickSlipID] bigint NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NOT NULL DEFAULT '',
    [TextField2] nvarchar(255) NOT NULL DEFAULT '',
    [TextField3] nvarchar(255) NOT NULL DEFAULT '',
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [TransportModeID] bigint NOT NULL DEFAULT 0,
    [ReceiverPort] nvarchar(255) NOT NULL DEFAULT '',
    [TotalCartons] decimal(18,6) NOT NULL DEFAULT 0,
    [WeighbridgeDocket] nvarchar(255) NOT NULL DEFAULT '',
    [IsImported] int NOT NULL DEFAULT 0,
    [OrderTypeID] bigint NOT NULL DEFAULT 0,
    [MFGWarehouseID] bigint NOT NULL DEFAULT 0,
    [ProFormaInvoiceID] bigint NOT NULL DEFAULT 0,
    [ExportedDate] datetime NULL,
    [OrderChangedDate] datetime NULL,
    [ManCustomerName] nvarchar(255) NOT NULL DEFAULT '',
    [ManCustomerAddress] nvarchar(255) NOT NULL DEFAULT '',
    [ManCustomerContact] nvarchar(255) NOT NULL DEFAULT '',
    [MaxNumberUsed] int NOT NULL DEFAULT 0,
    [ExternalConsignmentNo] nvarchar(255) NOT NULL DEFAULT '',
    [OrderSourceID] bigint NOT NULL DEFAULT 0,
    [IncotermID] bigint NOT NULL DEFAULT 0,
    [IndentPurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [ExternalID] nvarchar(255) NOT NULL DEFAULT '',
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [ExchangeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [AllowReceiptByCarton] int NOT NULL DEFAULT 0,
    [ActualDespatchDate] datetime NULL,
    [StockReOrderID] bigint NOT NULL DEFAULT 0,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [ManCustAddressFlag] int NOT NULL DEFAULT 0,
    [TemplateID] bigint NOT NULL DEFAULT 0,
    [CarrierLabelFileName] nvarchar(255) NOT NULL DEFAULT '',
    [BoxNumber] int NOT NULL DEFAULT 0,
    [SourceID] bigint NOT NULL DEFAULT 0,
    [ServiceID] bigint NOT NULL DEFAULT 0,
    [OrderLinesTypeID] bigint NOT NULL DEFAULT 0,
    [FreightCost] decimal(18,6) NOT NULL DEFAULT 0,
    [IsTransfer] int NOT NULL DEFAULT 0,
    [GUID] uniqueidentifier NOT NULL DEFAULT (NEWID())
)
GO

CREATE TABLE [SalesOrderBulkSlip] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [DateWanted] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [PrintNumber] int NOT NULL DEFAULT 0,
    [PrintNeededFlag] int NOT NULL DEFAULT 0,
    [ManifestCounter] int NOT NULL DEFAULT 0,
    [ShortPickFlag] int NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [WarehouseAreaID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [CarrierID] bigint NOT NULL DEFAULT 0,
    [LinesTypeID] bigint NOT NULL DEFAULT 0,
    [AssignedToID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [SlipNumber] nvarchar(255) NOT NULL DEFAULT '',
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [SalesOrderLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QtyShipped] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NOT NULL DEFAULT '',
    [QtyOrdered] float NOT NULL DEFAULT 0,
    [BackOrderQty] float NOT NULL DEFAULT 0,
    [UnitPrice] decimal(18,6) NOT NULL DEFAULT 0,
    [LineExtension] float NOT NULL DEFAULT 0,
    [DiscountAmount] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NOT NULL DEFAULT '',
    [ProductID] bigint NOT NULL DEFAULT 0,
    [DespatchDate] datetime NULL,
    [SOHQtyShipped] float NOT NULL DEFAULT 0,
    [SOHQtyOrdered] float NOT NULL DEFAULT 0,
    [PurchaseOrderLineID] bigint NOT NULL DEFAULT 0,
    [NonInventory] int NOT NULL DEFAULT 0,
    [SalesOrderID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ProductUOMID] bigint NOT NULL DEFAULT 0,
    [UnitCost] float NOT NULL DEFAULT 0,
    [ExciseID] bigint NOT NULL DEFAULT 0,
    [ExciseUnit] float NOT NULL DEFAULT 0,
    [ExciseRate] float NOT NULL DEFAULT 0,
    [TaxRate] float NOT NULL DEFAULT 0,
    [SOHQuantity] float NOT NULL DEFAULT 0,
    [DiscPercentage] float NOT NULL DEFAULT 0,
    [UnitPriceInclTax] decimal(18,6) NOT NULL DEFAULT 0,
    [ManualPrice] int NOT NULL DEFAULT 0,
    [CataloguePrice] int NOT NULL DEFAULT 0,
    [ManualCost] int NOT NULL DEFAULT 0,
    [Tint] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ExternalConsignmentReference] nvarchar(255) NOT NULL DEFAULT '',
    [UnitPriceDiscPerc] decimal(18,6) NOT NULL DEFAULT 0,
    [SystemPrice] decimal(18,6) NOT NULL DEFAULT 0,
    [PromoDiscValue] decimal(18,6) NOT NULL DEFAULT 0,
    [KiloPriced] int NOT NULL DEFAULT 0,
    [TotalWeightEntered] int NOT NULL DEFAULT 0,
    [TotalWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [PromotionPriceID] bigint NOT NULL DEFAULT 0,
    [LineTypeID] bigint NOT NULL DEFAULT 0,
    [LineCompleted] int NOT NULL DEFAULT 0,
    [OrigSalesOrderLineID] bigint NOT NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NOT NULL DEFAULT '',
    [LocalUnitPrice] decimal(18,6) NOT NULL DEFAULT 0,
    [LocalLineExtension] float NOT NULL DEFAULT 0,
    [InvoiceLineID] bigint NOT NULL DEFAULT 0,
    [ConsolidPickingSlipID] bigint NOT NULL DEFAULT 0,
    [OnCostFreight] float NOT NULL DEFAULT 0,
    [TotalVolume] decimal(18,6) NOT NULL DEFAULT 0,
    [PricingEffectiveID] bigint NOT NULL DEFAULT 0,
    [GUID] uniqueidentifier NOT NULL DEFAULT (NEWID()),
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NOT NULL DEFAULT '',
    [DGEPGNumber] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [StockOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderNo] nvarchar(255) NOT NULL DEFAULT '',
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [PrincipalManFlag] int NOT NULL DEFAULT 0,
    [PrincipalSenderID] bigint NOT NULL DEFAULT 0,
    [PrincipalAddressID] bigint NOT NULL DEFAULT 0,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [SupplierManFlag] int NOT NULL DEFAULT 0,
    [SupplierAddressID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ReceiverManFlag] int NOT NULL DEFAULT 0,
    [ReceiverAddressID] bigint NOT NULL DEFAULT 0,
    [OrderDate] datetime NULL,
    [DateWanted] datetime NULL,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [OrderTypeID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [BuyExchangeRate] float NOT NULL DEFAULT 0,
    [SellExchangeRate] float NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [ETADate] datetime NULL,
    [ReceiptDate] datetime NULL,
    [ReceiptedByID] bigint NOT NULL DEFAULT 0,
    [SubTotal] float NOT NULL DEFAULT 0,
    [TotalExtraCharges] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [OverseasOrder] int NOT NULL DEFAULT 0,
    [AssignedToID] bigint NOT NULL DEFAULT 0,
    [ImportedFlag] int NOT NULL DEFAULT 0,
    [RequiresPickup] int NOT NULL DEFAULT 0,
    [BackOrderNo] nvarchar(255) NOT NULL DEFAULT '',
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [PrincipalName] nvarchar(255) NOT NULL DEFAULT '',
    [PrincipalContact] nvarchar(255) NOT NULL DEFAULT '',
    [PrincipalTelephone] nvarchar(255) NOT NULL DEFAULT '',
    [PrincipalFax] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierName] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierContact] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierTelephone] nvarchar(255) NOT NULL DEFAULT '',
    [SupplierFax] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverName] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverContact] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiverTelephone] nvarchar(255) NOT NULL DEFAULT '',
    [AllowEarlyFlag] int NOT NULL DEFAULT 0,
    [AllowPartialFlag] int NOT NULL DEFAULT 0,
    [ShipVia] nvarchar(255) NOT NULL DEFAULT '',
    [Reference] nvarchar(255) NOT NULL DEFAULT '',
    [Instructions] nvarchar(max) NOT NULL DEFAULT '',
    [OrderNotes] nvarchar(max) NOT NULL DEFAULT '',
    [DeliveryDocketNo] nvarchar(255) NOT NULL DEFAULT '',
    [ReceiptNotes] nvarchar(max) NOT NULL DEFAULT '',
    [SupplierInvoiceNo] nvarchar(255) NOT NULL DEFAULT '',
    [JobReference] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerReference] nvarchar(255) NOT NULL DEFAULT '',
    [AllItemsScanned] int NOT NULL DEFAULT 0,
    [IsStockReturn] int NOT NULL DEFAULT 0,
    [CustomerDocRef] nvarchar(255) NOT NULL DEFAULT '',
    [ReleaseForReceipt] int NOT NULL DEFAULT 0,
    [CreatedFromCustomerOrder] int NOT NULL DEFAULT 0,
    [ExternalOrderType] nvarchar(255) NOT NULL DEFAULT '',
    [PrincipalWHCode] nvarchar(255) NOT NULL DEFAULT '',
    [ExternalInvoiceStatus] nvarchar(255) NOT NULL DEFAULT '',
    [UserDefined1] nvarchar(255) NOT NULL DEFAULT '',
    [UserDefined2] nvarchar(255) NOT NULL DEFAULT '',
    [UserDefined3] nvarchar(255) NOT NULL DEFAULT '',
    [PickupNotificationSent] int NOT NULL DEFAULT 0,
    [PickupDate] datetime NULL,
    [HaveEmailedFlag] int NOT NULL DEFAULT 0,
    [IsTransfer] int NOT NULL DEFAULT 0,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [EDIResponsePrincipalWH] nvarchar(100) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [StockOrderExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [ChargePriority] int NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeTaxID] bigint NOT NULL DEFAULT 0,
    [TaxRate] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [ChargeTotal] float NOT NULL DEFAULT 0,
    [ManualOverride] int NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [AutoPopulated] int NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NOT NULL DEFAULT '',
    [AutoPopulatedByContext] int NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [StockOrderLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [QtyOrdered] float NOT NULL DEFAULT 0,
    [ProductUOMID] bigint NOT NULL DEFAULT 0,
    [SOHQtyOrdered] float NOT NULL DEFAULT 0,
    [QtyConfirmed] float NOT NULL DEFAULT 0,
    [SOHQtyConfirmed] float NOT NULL DEFAULT 0,
    [QtyReceived] float NOT NULL DEFAULT 0,
    [SOHQtyReceived] float NOT NULL DEFAULT 0,
    [OriginalDate] datetime NULL,
    [ShippingDate] datetime NULL,
    [LineStatusID] bigint NOT NULL DEFAULT 0,
    [ETADate] datetime NULL,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [UnitCost] float NOT NULL DEFAULT 0,
    [JobNoID] bigint NOT NULL DEFAULT 0,
    [OrigStockOrderLineID] bigint NOT NULL DEFAULT 0,
    [ServiceQuantity] float NOT NULL DEFAULT 0,
    [ServiceID] bigint NOT NULL DEFAULT 0,
    [ServiceRate] float NOT NULL DEFAULT 0,
    [FixedServiceAmount] float NOT NULL DEFAULT 0,
    [ServiceUOMID] bigint NOT NULL DEFAULT 0,
    [LineExtendedCost] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [GMPurchaseOrderID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [ManualOverride] int NOT NULL DEFAULT 0,
    [UnitSell] float NOT NULL DEFAULT 0,
    [ExternalHeight] float NOT NULL DEFAULT 0,
    [ExternalWidth] float NOT NULL DEFAULT 0,
    [ExternalLength] float NOT NULL DEFAULT 0,
    [ExternalCubic] float NOT NULL DEFAULT 0,
    [ExternalCustomerCode] nvarchar(255) NOT NULL DEFAULT '',
    [ExternalWeight] float NOT NULL DEFAULT 0,
    [IsReceiveZero] int NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NOT NULL DEFAULT '',
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [ProductDesc] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerLineRef] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerOrderedProductCode] nvarchar(255) NOT NULL DEFAULT '',
    [ExternalInvoiceNumber] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerPONumber] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerProductCode] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerLineNo] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [WMS_ConsolChargeDoc] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsolChargeID] bigint NOT NULL DEFAULT 0,
    [DocumentID] bigint NOT NULL DEFAULT 0,
    [DocumentType] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ConsolChargeSummary] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [ChargeQuantity] float NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [ConsolChargeID] bigint NOT NULL DEFAULT 0,
    [ChargeDate] datetime NULL,
    [ChargeRate] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PalletLoad] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LoadNo] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [NumPallets] int NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL
)
GO

CREATE TABLE [WMS_PalletLoadLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PalletLoadID] bigint NOT NULL DEFAULT 0,
    [PackageID] bigint NOT NULL DEFAULT 0,
    [SalesOrderLineID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PalletTracking] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [PalletTypeID] bigint NOT NULL DEFAULT 0,
    [QtyIn] float NOT NULL DEFAULT 0,
    [QtyOut] float NOT NULL DEFAULT 0,
    [QtyExchange] float NOT NULL DEFAULT 0,
    [PalletTransferNo] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [WMS_ServiceCharge] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ChargeTotal] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [ServiceChargeNo] nvarchar(255) NOT NULL DEFAULT '',
    [CustomerReference] nvarchar(255) NOT NULL DEFAULT '',
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ChargeDate] datetime NULL,
    [Generated] int NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ServiceChargeLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Notes] nvarchar(max) NOT NULL DEFAULT '',
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [Tax] float NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [ChargeQuantity] float NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [ServiceChargeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockDistribution] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [DocumentType] int NOT NULL DEFAULT 0,
    [DocumentID] bigint NOT NULL DEFAULT 0,
    [DocumentDate] datetime NULL,
    [DistributedAmount] float NOT NULL DEFAULT 0,
    [NeedsRedistributionFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_WHArea] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AreaCode] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT '',
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [TemperatureZoneID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [WMS_WHArea_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WMS_WHAreaID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [AreaCode] nvarchar(255) NOT NULL DEFAULT '',
    [Description] nvarchar(255) NOT NULL DEFAULT ''
)
GO

-- Transport pricing and costing (clsTransportMainPricing, clsTransportMainCosting). A pricing code
-- (PRICING_CODE) names its tables in NumField1 to NumField9 and NumField11 to NumField13 (slots 1
-- to 12; each a PRICING_TABLE row, whose NumField1 is its PRICING_TABLE_TYPE_ENUM row, whose
-- NumField1 is the enumPricingTableType value) and its internal code in NumField10 (an
-- INTERNAL_PRICING_CODE row: the enumInternalPricingCode value in NumField1 and in Code);
-- FlagField1 1 prices by quantity breaks, TextField3 is the enumPricingType. GENERAL prices
-- freight by customer (IPC_GENERAL, the code a consignment is priced by when the client preference
-- TMS_MAIN_PRICING_CODE names none), TRANSPORT_DEFAULT costs it by subcontractor
-- (TransportDefault, the costing code when TMS_MAIN_COSTING_CODE names none); their rates are
-- entered as price cards (PricingHeader, PricingEffectiveDate, PricingQuantityBreak).
-- SUBCON_COST_CALC_METHOD lists the subcontractors' cost methods (eSubcontractorCostCalculationMethod).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '100', 'General freight', 100)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '1001', 'Cubic metre conversion', 1001)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '1020', 'Fuel levy', 1020)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4530', 'Onforwarding cubic', 4530)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4540', 'Transport default costing', 4540)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4549', 'Costs using the basic freight matrix', 4549)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4550', 'Costing percent of total', 4550)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4551', 'Costs using the contractor', 4551)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4552', 'Minimum cost on zone', 4552)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4553', 'Contractor onforwarding', 4553)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INTERNAL_PRICING_CODE', '4554', 'Contractor onforwarding minimum', 4554)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '1', 'Customer', 1, 'Customer')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField5]) VALUES ('PRICING_TABLE_TYPE_ENUM', '18', 'Subcontractor', 18, 'Subcontractor')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) SELECT 'PRICING_TABLE', 'CUSTOMER', 'Customer', [ID] FROM [Param] WHERE [Param] = 'PRICING_TABLE_TYPE_ENUM' AND [Code] = '1'
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) SELECT 'PRICING_TABLE', 'SUBCONTRACTOR', 'Subcontractor', [ID] FROM [Param] WHERE [Param] = 'PRICING_TABLE_TYPE_ENUM' AND [Code] = '18'
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [NumField3], [NumField4], [NumField5], [NumField6], [NumField7], [NumField8], [NumField9], [NumField10], [NumField11], [NumField12], [NumField13], [FlagField1], [FlagField2], [FlagField3], [FlagField4], [FlagField5], [TextField3])
    SELECT 'PRICING_CODE', 'GENERAL', 'General freight', T.[ID], 0, 0, 0, 0, 0, 0, 0, 0, I.[ID], 0, 0, 0, 1, 0, 0, 0, 0, '0' FROM [Param] AS T, [Param] AS I
    WHERE T.[Param] = 'PRICING_TABLE' AND T.[Code] = 'CUSTOMER' AND I.[Param] = 'INTERNAL_PRICING_CODE' AND I.[Code] = '100'
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [NumField3], [NumField4], [NumField5], [NumField6], [NumField7], [NumField8], [NumField9], [NumField10], [NumField11], [NumField12], [NumField13], [FlagField1], [FlagField2], [FlagField3], [FlagField4], [FlagField5], [TextField3])
    SELECT 'PRICING_CODE', 'TRANSPORT_DEFAULT', 'Transport default costing', T.[ID], 0, 0, 0, 0, 0, 0, 0, 0, I.[ID], 0, 0, 0, 1, 0, 0, 0, 0, '100' FROM [Param] AS T, [Param] AS I
    WHERE T.[Param] = 'PRICING_TABLE' AND T.[Code] = 'SUBCONTRACTOR' AND I.[Param] = 'INTERNAL_PRICING_CODE' AND I.[Code] = '4540'
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCON_COST_CALC_METHOD', 'ROUTE', 'Route code', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCON_COST_CALC_METHOD', 'PROPORTIONAL', 'Proportional', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCON_COST_CALC_METHOD', 'PIECE_RATE', 'Piece rate', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCON_COST_CALC_METHOD', 'STANDARD', 'Standard', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCON_COST_CALC_METHOD', 'COMMISSION', 'Freight charge by commission rate', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('SUBCON_COST_CALC_METHOD', 'PIECE_FREIGHT', 'Piece rate charges plus freight', 5)
-- The folders the server's photo queues save handheld photos to (DirectoryConfig.DirectoryTypeID;
-- eDirectoryType in NumField1); the folder itself is set up on the server's machine.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DIRECTORY_TYPE', 'CONSIGNMENT_PHOTO', 'Consignment photos', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DIRECTORY_TYPE', 'STOCKORDER_PHOTO', 'Stock order photos', 17)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DIRECTORY_TYPE', 'EVENTSCANNING_PHOTO', 'Event scanning photos', 19)
-- The results of a receiver's pre-delivery confirmation that a run checks (enumResult).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '100', 'Complete', 100)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '101', 'Pending', 101)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('PREDELIVERY_CONFIRM_RESULT', '102', 'Invalid', 102)
GO

-- Warehouse: stock, bins, orders
CREATE TABLE [WMS_BinLocation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(50) NOT NULL,
    [Description] nvarchar(255) NULL,
    [BinClassID] bigint NOT NULL DEFAULT 0,
    [BinTypeID] bigint NOT NULL DEFAULT 0,
    [Aisle] int NOT NULL DEFAULT 0,
    [Bay] int NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [HeightDim] int NOT NULL DEFAULT 0,
    [Weight] decimal(18,6) NOT NULL DEFAULT 0,
    [VolumeUse] int NOT NULL DEFAULT 0,
    [WeightUse] int NOT NULL DEFAULT 0,
    [QuantityUse] int NOT NULL DEFAULT 0,
    [WHAreaID] bigint NOT NULL DEFAULT 0,
    [AccessRatingID] bigint NOT NULL DEFAULT 0,
    [TemperatureZoneID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [RMS_CarriageID] bigint NOT NULL DEFAULT 0,
    [PickSequenceNo] int NOT NULL DEFAULT 0,
    [StorageType] int NOT NULL DEFAULT 0,
    [PickfaceFlag] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [WMS_BinLocation_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WMS_BinLocationID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(255) NULL
)
GO

-- A product's stock per warehouse and principal, per batch, and per bin: moved by stock transactions.
CREATE TABLE [WMS_ProdWH] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [SOHQty] decimal(18,6) NOT NULL DEFAULT 0,
    [CommittedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [MFGCommittedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [FcstCommittedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [FCSTMFGCommittedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [OnOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [MFGOnOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [FcstOnOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [FCSTMFGOnOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [InTransitQty] decimal(18,6) NOT NULL DEFAULT 0,
    [StocktakeQty] decimal(18,6) NOT NULL DEFAULT 0,
    [WIPQty] decimal(18,6) NOT NULL DEFAULT 0,
    [ReservedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [GradedSOHQty] decimal(18,6) NOT NULL DEFAULT 0,
    [GradedReservedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [MinStockLevel] decimal(18,6) NOT NULL DEFAULT 0,
    [MinStockLevelDays] decimal(18,6) NOT NULL DEFAULT 0,
    [MaxStockLevel] decimal(18,6) NOT NULL DEFAULT 0,
    [EstimatedLowStockQty] decimal(18,6) NOT NULL DEFAULT 0,
    [MinOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [OrderMultiple] decimal(18,6) NOT NULL DEFAULT 0,
    [LeadTime] decimal(18,6) NOT NULL DEFAULT 0,
    [BinLocationID] bigint NOT NULL DEFAULT 0,
    [ReceiptBinLocationID] bigint NOT NULL DEFAULT 0,
    [BinMinCapacity] decimal(18,6) NOT NULL DEFAULT 0,
    [UseDefaultBinOnly] int NOT NULL DEFAULT 0,
    [BinStorageType] int NOT NULL DEFAULT 0,
    [FcstAvgDailyUseMFG] decimal(18,6) NOT NULL DEFAULT 0,
    [FcstAvgDailyUseSales] decimal(18,6) NOT NULL DEFAULT 0,
    [CycleCountCategoryID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [DateLastMovement] datetime NULL,
    [DateLastStocktake] datetime NULL,
    [EstimatedLowStockDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WMS_ProdWHBatch] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Serial_Batch] nvarchar(100) NOT NULL DEFAULT '',
    [GradeID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [SOHQty] decimal(18,6) NOT NULL DEFAULT 0,
    [CommittedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [OnOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [InTransitQty] decimal(18,6) NOT NULL DEFAULT 0,
    [WIPQty] decimal(18,6) NOT NULL DEFAULT 0,
    [StockNotesID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WMS_ProdWHBatchBin] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [BinLocationID] bigint NOT NULL DEFAULT 0,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [Serial_Batch] nvarchar(100) NOT NULL DEFAULT '',
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [SOHQty] decimal(18,6) NOT NULL DEFAULT 0,
    [ReservedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [StockNotesID] bigint NOT NULL DEFAULT 0,
    [InStockTake] int NOT NULL DEFAULT 0,
    [LastMovement] datetime NULL,
    [LastStocktake] datetime NULL,
    [LastReceiptDate] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WMS_StockNotes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Notes] nvarchar(max) NULL
)
GO

-- Every movement of stock (StockTransType in TransactionType), signed: Qty in stock units,
-- TransactionQty in the document's unit (UOMID); ReferenceID the document, ReferenceDetailLineID its line.
CREATE TABLE [WMS_StockTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [BinLocationID] bigint NOT NULL DEFAULT 0,
    [Serial_Batch] nvarchar(100) NOT NULL DEFAULT '',
    [GradeID] bigint NOT NULL DEFAULT 0,
    [Qty] decimal(18,6) NOT NULL DEFAULT 0,
    [TransactionQty] decimal(18,6) NOT NULL DEFAULT 0,
    [DocDateOpenBalQty] decimal(18,6) NOT NULL DEFAULT 0,
    [TxnDateOpenBalQty] decimal(18,6) NOT NULL DEFAULT 0,
    [TransactionDate] datetime NULL,
    [TransactionType] int NOT NULL DEFAULT 0,
    [DocumentDate] datetime NULL,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceDetailLineID] bigint NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [ManualReason] nvarchar(255) NULL,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [PackageID] bigint NOT NULL DEFAULT 0,
    [NonTraceSerialBatch] nvarchar(100) NULL,
    [StockNotesID] bigint NOT NULL DEFAULT 0,
    [isImported] int NOT NULL DEFAULT 0,
    [isExported] int NOT NULL DEFAULT 0,
    [DateExported] datetime NULL
)
GO

CREATE TABLE [WMS_StockAdjustment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AdjustmentNo] nvarchar(20) NOT NULL DEFAULT '',
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [AdjustmentDate] datetime NULL,
    [ActualAdjustmentDate] datetime NULL,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockAdjustmentLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockAdjustmentID] bigint NOT NULL DEFAULT 0,
    [StockTransactionID] bigint NOT NULL DEFAULT 0,
    [ProductCost] decimal(18,6) NOT NULL DEFAULT 0
)
GO

-- A customer's order of stock from a warehouse: its lines, the batch lines each line is picked
-- from (ProdWHBatchBinID: the stock row), its extra charges; despatch takes the stock out.
CREATE TABLE [CustomerOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderNo] nvarchar(50) NOT NULL DEFAULT '',
    [BackOrderNo] nvarchar(50) NOT NULL DEFAULT '',
    [OrderDate] datetime NULL,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [CustomerReference] nvarchar(255) NULL,
    [Reference] nvarchar(255) NULL,
    [CustomerPickupFlag] int NOT NULL DEFAULT 0,
    [DestinationID] bigint NOT NULL DEFAULT 0,
    [DestinationManAddress] int NOT NULL DEFAULT 0,
    [DestinationName] nvarchar(255) NULL,
    [DestinationAddressID] bigint NOT NULL DEFAULT 0,
    [DestinationContactName] nvarchar(255) NULL,
    [DestinationTelephoneNo] nvarchar(50) NULL,
    [DestinationAreaID] bigint NOT NULL DEFAULT 0,
    [DeliveryFlag] int NOT NULL DEFAULT 0,
    [DeliveryDate] datetime NULL,
    [OriginalDeliveryDate] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [DispatchBinID] bigint NOT NULL DEFAULT 0,
    [OperationalStatusID] bigint NOT NULL DEFAULT 0,
    [FinancialStatusID] bigint NOT NULL DEFAULT 0,
    [Instructions] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [OrderPrinted] int NOT NULL DEFAULT 0,
    [DespatchDockedPrinted] int NOT NULL DEFAULT 0,
    [PickSlipPrintCount] int NOT NULL DEFAULT 0,
    [DespatchPrintCount] int NOT NULL DEFAULT 0,
    [AllowPartialBackorders] int NOT NULL DEFAULT 0,
    [Operator] nvarchar(100) NULL,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalExtraCharges] decimal(18,6) NOT NULL DEFAULT 0,
    [Tax] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [UserDefined1] nvarchar(255) NULL, [UserDefined2] nvarchar(255) NULL, [UserDefined3] nvarchar(255) NULL,
    [UserDefined4] nvarchar(255) NULL, [UserDefined5] nvarchar(255) NULL,
    [ChargeZoneID] bigint NOT NULL DEFAULT 0,
    [DeliveryRunID] bigint NOT NULL DEFAULT 0,
    [ConsignmentReference] nvarchar(255) NULL,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ConsignmentDebtorID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [SalesmanID] bigint NOT NULL DEFAULT 0,
    [SalesAreaID] bigint NOT NULL DEFAULT 0,
    [AssignedToID] bigint NOT NULL DEFAULT 0,
    [PickedByUserID] bigint NOT NULL DEFAULT 0,
    [DespatchDate] datetime NULL,
    [OrderImported] int NOT NULL DEFAULT 0,
    [IsImported] int NOT NULL DEFAULT 0,
    [ImportFileName] nvarchar(255) NULL,
    [DeliveryRequired] int NOT NULL DEFAULT 0,
    [BulkPickSlipID] bigint NOT NULL DEFAULT 0,
    [ExternalOrderType] nvarchar(100) NULL,
    [ExternalInvoiceStatus] nvarchar(100) NULL,
    [JobReference] nvarchar(255) NULL,
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [CustomerDocRef] nvarchar(255) NULL,
    [ConfirmationFileTypeID] bigint NOT NULL DEFAULT 0,
    [AllItemsScanned] int NOT NULL DEFAULT 0,
    [GradedStockOnly] int NOT NULL DEFAULT 0,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [EDIPODResponseRequired] int NOT NULL DEFAULT 0,
    [EDIPODResponseSent] int NOT NULL DEFAULT 0,
    [EDIResponsePrincipalWH] nvarchar(100) NULL,
    [SpecialRequirements] int NOT NULL DEFAULT 0,
    [ReleaseForPicking] int NOT NULL DEFAULT 0,
    [PickDateWanted] datetime NULL,
    [WasPicked] int NOT NULL DEFAULT 0,
    [SubcontractorID] bigint NOT NULL DEFAULT 0,
    [SubcontractorChargeAccountID] bigint NOT NULL DEFAULT 0,
    [SubcontractorCalcAccountID] bigint NOT NULL DEFAULT 0,
    [OrderExportedFlag] int NOT NULL DEFAULT 0,
    [NeedsReAllocationFlag] int NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [CarrierID] bigint NOT NULL DEFAULT 0,
    [CarrierServiceID] bigint NOT NULL DEFAULT 0,
    [TrackingNumber] nvarchar(100) NULL,
    [ReceiverEmailAddress] nvarchar(255) NULL,
    [IsTransfer] int NOT NULL DEFAULT 0,
    [TransferStockOrderID] bigint NOT NULL DEFAULT 0,
    [TimedJobPickupTime] datetime NULL,
    [TimedJobDeliveryTime] datetime NULL,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [StockOrderID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [CustomerOrderLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [LineNumber] nvarchar(50) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProductUOMID] bigint NOT NULL DEFAULT 0,
    [QtyOrdered] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NOT NULL DEFAULT 0,
    [BackOrderQty] decimal(18,6) NOT NULL DEFAULT 0,
    [CustomerOrderedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQtyAllocated] decimal(18,6) NOT NULL DEFAULT 0,
    [ShortStockFlag] int NOT NULL DEFAULT 0,
    [ChargingMethodID] bigint NOT NULL DEFAULT 0,
    [ChargingUOMID] bigint NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [LineTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [CustomerPONumber] nvarchar(100) NULL,
    [CustomerProductNumber] nvarchar(100) NULL,
    [TransactionRequestID] bigint NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL
)
GO

CREATE TABLE [CustomerOrderBatchDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderLineID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [ProdWHBatchBinID] bigint NOT NULL DEFAULT 0,
    [SerialBatchID] bigint NOT NULL DEFAULT 0,
    [SerialBatch] nvarchar(100) NOT NULL DEFAULT '',
    [GradeID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [QtyOrdered] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyPicked] decimal(18,6) NOT NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQtyOrdered] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQtyShipped] decimal(18,6) NOT NULL DEFAULT 0,
    [SOHQtyAllocated] decimal(18,6) NOT NULL DEFAULT 0,
    [PackageID] bigint NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargingUOMID] bigint NOT NULL DEFAULT 0,
    [PickedFlag] int NOT NULL DEFAULT 0,
    [ScannedFlag] int NOT NULL DEFAULT 0,
    [PickProdAltUOMID] bigint NOT NULL DEFAULT 0,
    [PickUOMPickedQty] decimal(18,6) NOT NULL DEFAULT 0,
    [PickUOMShippedQty] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [CustomerOrderExtraCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [ChargeID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [ChargePriority] bigint NOT NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeUOMID] bigint NOT NULL DEFAULT 0,
    [ChargeTaxID] bigint NOT NULL DEFAULT 0,
    [TaxRate] decimal(18,6) NOT NULL DEFAULT 0,
    [Tax] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [ManualOverride] int NOT NULL DEFAULT 0,
    [AutoPopulated] int NOT NULL DEFAULT 0,
    [AutoPopulatedByContext] bigint NOT NULL DEFAULT 0,
    [AutoPopulatedLinkID] bigint NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL
)
GO

-- The packages (cartons, pallets) stock stands in.
CREATE TABLE [WMS_Package] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PackageNumberID] bigint NOT NULL DEFAULT 0,
    [Barcode] nvarchar(100) NULL,
    [PalletNo] nvarchar(100) NULL,
    [PackageTypeID] bigint NOT NULL DEFAULT 0,
    [PalletTypeID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [BinLocationID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [IncludeSlipSheet] int NOT NULL DEFAULT 0,
    [InStocktake] int NOT NULL DEFAULT 0,
    [IsDespatched] int NOT NULL DEFAULT 0,
    [IsReserved] int NOT NULL DEFAULT 0,
    [IsPrinted] int NOT NULL DEFAULT 0,
    [DateDespatched] datetime NULL,
    [DespatchedByID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL
)
GO

-- The packages an order (ReferenceTypeID: LANTAVIA.Enums.ReferenceType, ReferenceID) ships in.
CREATE TABLE [OrderShipmentDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [Qty] int NOT NULL DEFAULT 0,
    [PackageTypeID] bigint NOT NULL DEFAULT 0,
    [PackageWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalWeight] decimal(18,6) NOT NULL DEFAULT 0,
    [Length] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [Volume] decimal(18,6) NOT NULL DEFAULT 0
)
GO

-- The physical statuses of a customer order (eCustOrdPhysicalStatus in NumField1).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'ENTERED', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'CONFIRMED', 'Confirmed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PICKJOB', 'Pick job generated', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PARTPICKED', 'Part picked', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'PICKED', 'Picked', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'DESPATCHED', 'Despatched', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'DELIVERED', 'Delivered', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'CANCELLED', 'Cancelled', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'INTRANSIT', 'In transit', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'EXCEPTION', 'Exception', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CUSTOMER_ORDER_PHYSICAL_STATUS', 'MERGED', 'Merged', 11)
-- Stock adjustment numbers (clsCommonFunctions.GenerateNumber): length, first number, table, column.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'STOCK_ADJUSTMENT', 'Stock adjustment', 8, 1, 'WMS_StockAdjustment', 'AdjustmentNo', 'ADJ', '')
GO


-- Product extras: descriptions, allergens, poison schedules, web and "has no" flags, locked products,
-- supplier and customer product codes, product batches of documents, DG UN numbers, lab tests,
-- principal defaults and pick method priorities.
CREATE TABLE [ProductDescription] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductDescriptionTypeID] bigint NULL DEFAULT 0,
    [FileTypeEnum] int NULL DEFAULT 0,
    [FileContents] nvarchar(max) NULL,
    [SEOTitle] nvarchar(255) NULL,
    [SEODescription] nvarchar(255) NULL
)
GO

CREATE TABLE [ProductAllergen] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [AllergenID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ProductHasNo] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [HasNoID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ProductPoisonSchedule] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PoisonScheduleID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ProductWebsite] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [WebsiteID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [LockedProducts] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [SenderReceiverID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_SupplierProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [SupplierID] bigint NULL DEFAULT 0,
    [ProductCode] nvarchar(255) NULL,
    [ProductDescription] nvarchar(255) NULL,
    [CurrentPrice] decimal(18,6) NULL DEFAULT 0,
    [CurrentDate] datetime NULL,
    [CurCurrencyID] bigint NULL DEFAULT 0,
    [PreviousPrice] decimal(18,6) NULL DEFAULT 0,
    [PreviousDate] datetime NULL,
    [PrevCurrencyID] bigint NULL DEFAULT 0,
    [Ranking] int NULL DEFAULT 0,
    [MinOrderQty] decimal(18,6) NULL DEFAULT 0,
    [OrderMultiple] decimal(18,6) NULL DEFAULT 0,
    [FreightDetails] nvarchar(max) NULL,
    [Comments] nvarchar(max) NULL,
    [Active] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UOMID] bigint NULL DEFAULT 0,
    [LeadTime] bigint NULL DEFAULT 0,
    [ApprovalStatusID] bigint NULL DEFAULT 0,
    [ApprovedDate] datetime NULL,
    [ReviewDate] datetime NULL,
    [ApprovalNotes] nvarchar(max) NULL,
    [DelivMo] int NULL DEFAULT 0,
    [DelivTu] int NULL DEFAULT 0,
    [DelivWe] int NULL DEFAULT 0,
    [DelivTh] int NULL DEFAULT 0,
    [DelivFr] int NULL DEFAULT 0,
    [DelivSa] int NULL DEFAULT 0,
    [DelivSu] int NULL DEFAULT 0,
    [DirectDelivery] int NULL DEFAULT 0,
    [TariffCode] nvarchar(255) NULL,
    [ImportDutyPct] decimal(18,6) NULL DEFAULT 0,
    [PurchaseFreightPct] decimal(18,6) NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [DirectDeliveryFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_CustomerProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductCode] nvarchar(255) NULL,
    [ProductDescription] nvarchar(255) NULL,
    [ProductID] bigint NULL DEFAULT 0,
    [CustomerID] bigint NULL DEFAULT 0,
    [Comments] nvarchar(max) NULL,
    [Active] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [MinTrolleyLevel] int NULL DEFAULT 0,
    [ShowOnWebFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_RecentOrderedProd] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ProductBatch] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocumentType] int NULL DEFAULT 0,
    [DocumentID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [DocumentLineID] bigint NULL DEFAULT 0,
    [Quantity] decimal(18,6) NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [AuthorisedUserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [DG_UNIDInfo] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UNIDText] nvarchar(max) NULL,
    [DGClassID] int NULL DEFAULT 0,
    [DGClassText] nvarchar(max) NULL,
    [DGProperShippingDescription] nvarchar(255) NULL,
    [Active] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [EPGDocumentID] bigint NULL DEFAULT 0,
    [Threshold] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [QA_ProductLabTest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [LabTestID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PrincipalDefault] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [ProductGroupID] bigint NULL DEFAULT 0,
    [StockOrderChargingUOM] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PrincipalProdFieldDefault] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NULL DEFAULT 0,
    [FieldID] bigint NULL DEFAULT 0,
    [ValueID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [PickMethodPriority] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PickMethodID] bigint NULL DEFAULT 0,
    [PickMethodEnum] int NULL DEFAULT 0,
    [Ranking] int NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0
)
GO

-- Bins and stock: bin restrictions, product bin ranges and pick faces, receipts of stock into bins
-- (FIFO) and their transactions, revaluations, valuations, storage charge snapshots, targets,
-- trolleys and minimum sales orders.
CREATE TABLE [WMS_BinLocationAllergen] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BinLocationID] bigint NULL DEFAULT 0,
    [AllergenID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_BinLocationDGClass] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BinLocationID] bigint NULL DEFAULT 0,
    [DGClassID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_BinLocationPoison] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BinLocationID] bigint NULL DEFAULT 0,
    [PoisonScheduleID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ProdWHBinRange] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductWarehouseID] bigint NULL DEFAULT 0,
    [Ranking] int NULL DEFAULT 0,
    [BinLocationFromID] bigint NULL DEFAULT 0,
    [BinLocationToID] bigint NULL DEFAULT 0,
    [MinStockLevel] decimal(18,6) NULL DEFAULT 0,
    [MaxStockLevel] decimal(18,6) NULL DEFAULT 0,
    [ReplenishMethodID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ProdWHPickFace] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductWarehouseID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [MinQuantity] decimal(18,6) NULL DEFAULT 0,
    [MaxQuantity] decimal(18,6) NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ProdWHBatchBinReceipt] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceTypeID] bigint NULL DEFAULT 0,
    [ReferenceID] bigint NULL DEFAULT 0,
    [ReceiptDate] datetime NULL,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [ProdWHBatchBinID] bigint NULL DEFAULT 0,
    [NegativeReceiptFlag] int NULL DEFAULT 0,
    [ReferenceDetailLineID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ProdWHBatchBinReceiptTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProdWHBatchBinReceiptID] bigint NULL DEFAULT 0,
    [StockTransactionID] bigint NULL DEFAULT 0,
    [SOHQty] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ReceiptTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReceiptID] bigint NULL DEFAULT 0,
    [DocumentDate] datetime NULL,
    [TransactionDate] datetime NULL,
    [TransactionQty] decimal(18,6) NULL DEFAULT 0,
    [TransactionType] int NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockRevaluation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [PrevCostPrice] decimal(18,6) NULL DEFAULT 0,
    [UpdatedBy] bigint NULL DEFAULT 0,
    [UpdatedDate] datetime NULL,
    [WarehouseID] bigint NULL DEFAULT 0,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [NewCostPrice] decimal(18,6) NULL DEFAULT 0,
    [PurchaseOrderID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockValuation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Lastupdated] datetime NULL,
    [UpdatedByID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ValuationDate] datetime NULL,
    [WarehouseID] bigint NULL DEFAULT 0,
    [StocktakeID] bigint NULL DEFAULT 0,
    [ExportedFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockValuationDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockValuationID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [WIPQty] decimal(18,6) NULL DEFAULT 0,
    [UnitCost] decimal(18,6) NULL DEFAULT 0,
    [ListPrice] decimal(18,6) NULL DEFAULT 0,
    [ReceiptDate] datetime NULL
)
GO

CREATE TABLE [WMS_StockValuationBatchBin] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockValuationID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [Serial_Batch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [ReceiptDate] datetime NULL,
    [WarehouseID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockSnapshotPrincipal] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [GeneratedDate] datetime NULL,
    [ReceiverID] bigint NULL DEFAULT 0,
    [TotalDGPalletsCalc] decimal(18,6) NULL DEFAULT 0,
    [TotalDGPalletsActual] decimal(18,6) NULL DEFAULT 0,
    [TotalNonDGPalletsCalc] decimal(18,6) NULL DEFAULT 0,
    [TotalNonDGPalletsActual] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockSnapshotDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ChargeDate] datetime NULL,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [DGFlag] int NULL DEFAULT 0,
    [ProductGroupID] bigint NULL DEFAULT 0,
    [Storage_UOMID] bigint NULL DEFAULT 0,
    [ReceiptDate] datetime NULL,
    [PalletTypeID] bigint NULL DEFAULT 0,
    [Volume] decimal(18,6) NULL DEFAULT 0,
    [Serial_Batch] nvarchar(255) NULL,
    [UOMID] bigint NULL DEFAULT 0,
    [ReceiverID] bigint NULL DEFAULT 0,
    [DespatchSOHQty] decimal(18,6) NULL DEFAULT 0,
    [CalcPallets] decimal(18,6) NULL DEFAULT 0,
    [DespatchPallets] decimal(18,6) NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockSnapshotDetailPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PackageID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ChargeDate] datetime NULL
)
GO

CREATE TABLE [WMS_StockSnapshotSummary] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ChargePallets] decimal(18,6) NULL DEFAULT 0,
    [ProductGroupID] bigint NULL DEFAULT 0,
    [PalletTypeID] bigint NULL DEFAULT 0,
    [ChargeDate] datetime NULL,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [TotalCubic] decimal(18,6) NULL DEFAULT 0,
    [DGStorageFlag] int NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [ReceiverID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [Pallets] decimal(18,6) NULL DEFAULT 0,
    [DespPallets] decimal(18,6) NULL DEFAULT 0,
    [DespChargePallets] decimal(18,6) NULL DEFAULT 0,
    [BinClassID] bigint NULL DEFAULT 0,
    [BinCount] int NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StockSnapshotExtraCharge] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [ChargeDate] datetime NULL,
    [UOMID] bigint NULL DEFAULT 0,
    [TotalCubic] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_StocksnapshotPalletRental] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [PalletTypeID] bigint NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [ChargeDate] datetime NULL
)
GO

CREATE TABLE [WMS_StockSnapshotTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockSnapshotID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [Serial_Batch] nvarchar(255) NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [Qty] decimal(18,6) NULL DEFAULT 0,
    [TransactionDate] datetime NULL,
    [TransactionType] int NULL DEFAULT 0,
    [ReferenceID] bigint NULL DEFAULT 0,
    [UserID] bigint NULL DEFAULT 0,
    [ReasonID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [TransactionQty] decimal(18,6) NULL DEFAULT 0,
    [DocumentDate] datetime NULL,
    [UseByDate] datetime NULL,
    [MFGDate] datetime NULL,
    [Reference] nvarchar(255) NULL,
    [PackageID] bigint NULL DEFAULT 0,
    [ReferenceDetailLineID] bigint NULL DEFAULT 0,
    [NonTraceSerialBatch] nvarchar(255) NULL
)
GO

CREATE TABLE [WMS_WarehouseTargets] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WarehouseID] bigint NULL DEFAULT 0,
    [TargetMonth] int NULL DEFAULT 0,
    [AvgPerSale] decimal(18,6) NULL DEFAULT 0,
    [ItemsPerTxn] decimal(18,6) NULL DEFAULT 0,
    [StoreTarget] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_Trolley] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AddressID] bigint NULL DEFAULT 0,
    [RequiresCreditNote] int NULL DEFAULT 0,
    [SerialNo] nvarchar(255) NULL,
    [WarehouseID] bigint NULL DEFAULT 0,
    [DebtorID] bigint NULL DEFAULT 0,
    [ReceiverID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [Capacity] decimal(18,6) NULL DEFAULT 0,
    [CurrentLevel] decimal(18,6) NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [LastChecked] datetime NULL,
    [RequiresLastRead] int NULL DEFAULT 0,
    [ReturnConsignmentID] bigint NULL DEFAULT 0,
    [TrolleyProductID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_MinSalesOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerGroupID] bigint NULL DEFAULT 0,
    [CustomerID] bigint NULL DEFAULT 0,
    [ProductGroupID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [Quantity] decimal(18,6) NULL DEFAULT 0,
    [Multiple] decimal(18,6) NULL DEFAULT 0,
    [Value] decimal(18,6) NULL DEFAULT 0,
    [Weight] decimal(18,6) NULL DEFAULT 0,
    [EffectiveFrom] datetime NULL,
    [EffectiveTo] datetime NULL,
    [Active] int NULL DEFAULT 0
)
GO

-- Packages: package numbers, their lines, and the packages of each kind of order.
CREATE TABLE [WMS_PackageNumber] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PackageNumber] nvarchar(255) NULL,
    [BarCode] nvarchar(255) NULL,
    [PackageTypeID] bigint NULL DEFAULT 0,
    [StatusID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [PrefixID] bigint NULL DEFAULT 0,
    [ReservedUserID] bigint NULL DEFAULT 0,
    [CreatedBy] bigint NULL DEFAULT 0,
    [CreatedDate] datetime NULL
)
GO

CREATE TABLE [WMS_PackageLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [Quantity] decimal(18,6) NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [OrigQuantity] decimal(18,6) NULL DEFAULT 0,
    [ChildPackageID] bigint NULL DEFAULT 0,
    [StockNotesID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [CustomerOrderPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [CreatedAfterDespatch] int NULL DEFAULT 0
)
GO

CREATE TABLE [StockOrderPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [CreatedAfterDespatch] int NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [Quantity] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [StockMovementPackage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockMovementID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [FromBinLocationID] bigint NULL DEFAULT 0,
    [ToBinLocationID] bigint NULL DEFAULT 0,
    [ToBinCode] nvarchar(255) NULL,
    [ToBinDesc] nvarchar(255) NULL
)
GO

CREATE TABLE [OrderShipmentDetailLabel] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderShipmentDetailID] bigint NULL DEFAULT 0,
    [ItemNo] int NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [BarcodeFormatEnum] int NULL DEFAULT 0
)
GO

-- Customer orders: bulk pick slips, the change log, import exceptions and the PDA's repick queue.
CREATE TABLE [CustomerOrderBulkSlip] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssignedToID] bigint NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [DateRequired] datetime NULL,
    [LabelsVerifiedFlag] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [ManifestCounter] int NULL DEFAULT 0,
    [ManifestID] bigint NULL DEFAULT 0,
    [ManualLabelVerifyFlag] int NULL DEFAULT 0,
    [OrderDate] datetime NULL,
    [PrincipalID] bigint NULL DEFAULT 0,
    [PrintAscendingFlag] int NULL DEFAULT 0,
    [PrintNeededFlag] int NULL DEFAULT 0,
    [ReceiverID] bigint NULL DEFAULT 0,
    [ShortLabelVerifyFlag] int NULL DEFAULT 0,
    [ShortPickFlag] int NULL DEFAULT 0,
    [SlipNumber] nvarchar(255) NULL,
    [StatusID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [LabelsVerifiedByUserID] bigint NULL DEFAULT 0,
    [LabelsVerifiedDateTime] datetime NULL
)
GO

CREATE TABLE [CustomerOrderChangeLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ChangedFieldID] bigint NULL DEFAULT 0,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [DateSent] datetime NULL,
    [DateUpdated] datetime NULL,
    [ReasonID] bigint NULL DEFAULT 0,
    [UserID] bigint NULL DEFAULT 0,
    [ValueAfter] nvarchar(255) NULL,
    [ValueBefore] nvarchar(255) NULL
)
GO

CREATE TABLE [CustomerOrderImportExceptions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [CustomerOrderImportExceptionTypeID] bigint NULL DEFAULT 0,
    [ErrorMessage] nvarchar(max) NULL,
    [FileName] nvarchar(255) NULL,
    [IsExceptionCleared] int NULL DEFAULT 0,
    [LogWhen] datetime NULL,
    [RawDataLine] nvarchar(max) NULL
)
GO

CREATE TABLE [PDA_RepickQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [WhenLogged] datetime NULL
)
GO

-- Stock orders (receipts): batch lines, answers to receipt questions, photos, import exceptions,
-- pre-planning. StockOrderBatch, which the pick slip joins, is the stock orders' batch lines.
CREATE TABLE [StockOrderBatchDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyReceived] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyReceived] decimal(18,6) NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [SerialBatch] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [QtyBackOrder] decimal(18,6) NULL DEFAULT 0,
    [QtyConfirmed] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyConfirmed] decimal(18,6) NULL DEFAULT 0,
    [UnitCost] decimal(18,6) NULL DEFAULT 0,
    [ScannedFlag] int NULL DEFAULT 0,
    [PDAQtyReceived] decimal(18,6) NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [IncludeSlipSheet] int NULL DEFAULT 0,
    [StockNotesID] bigint NULL DEFAULT 0
)
GO

CREATE VIEW [StockOrderBatch] AS SELECT * FROM [StockOrderBatchDetail]
GO

CREATE TABLE [StockOrderAnswer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [StockOrderBatchDetailID] bigint NULL DEFAULT 0,
    [QuestionID] bigint NULL DEFAULT 0,
    [DisplayOrder] int NULL DEFAULT 0,
    [AnswerTime] datetime NULL,
    [AnswerType] int NULL DEFAULT 0,
    [TextAnswer] nvarchar(255) NULL,
    [NumericAnswer] decimal(18,6) NULL DEFAULT 0,
    [EnteredByID] bigint NULL DEFAULT 0,
    [EnteredByDate] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [IncorrectAnswer] bit NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StockOrderPhoto] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NULL,
    [StockOrderID] bigint NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [FileName] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [StockOrderAnswerID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StockOrderImportExceptions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [IsExceptionCleared] int NULL DEFAULT 0
)
GO

CREATE TABLE [StockOrderPrePlanning] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [Qty] decimal(18,6) NULL DEFAULT 0
)
GO

-- Purchase orders: batch lines, answers, cost details and their templates, instructions, lab tests,
-- and the creditor invoices matched to them.
CREATE TABLE [PurchaseOrderBatchDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [PurchaseOrderLineID] bigint NULL DEFAULT 0,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyReceived] decimal(18,6) NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [QtyBackOrder] decimal(18,6) NULL DEFAULT 0,
    [QtyConfirmed] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyConfirmed] decimal(18,6) NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [UnitCost] decimal(18,6) NULL DEFAULT 0,
    [PDAQtyReceived] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyReceived] decimal(18,6) NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [StockNotesID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderAnswer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [PurchaseOrderBatchDetailID] bigint NULL DEFAULT 0,
    [QuestionID] bigint NULL DEFAULT 0,
    [NumericAnswer] decimal(18,6) NULL DEFAULT 0,
    [TextAnswer] nvarchar(255) NULL
)
GO

CREATE TABLE [PurchaseOrderCostDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [PurchaseOrderLineID] bigint NULL DEFAULT 0,
    [PurchaseCostID] bigint NULL DEFAULT 0,
    [PurchaseCostMethodID] bigint NULL DEFAULT 0,
    [CostMethodENum] int NULL DEFAULT 0,
    [CostLevel] int NULL DEFAULT 0,
    [CostBasis] decimal(18,6) NULL DEFAULT 0,
    [Rate1] decimal(18,6) NULL DEFAULT 0,
    [Rate1IsPercent] int NULL DEFAULT 0,
    [Rate2Multiply] decimal(18,6) NULL DEFAULT 0,
    [Rate3Divide] decimal(18,6) NULL DEFAULT 0,
    [CostResult] decimal(18,6) NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderCostDetailTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [SupplierID] bigint NULL DEFAULT 0,
    [IncotermID] bigint NULL DEFAULT 0,
    [PurchaseCostID] bigint NULL DEFAULT 0,
    [Rate1] decimal(18,6) NULL DEFAULT 0,
    [Rate1IsPercent] int NULL DEFAULT 0,
    [Rate2Multiply] decimal(18,6) NULL DEFAULT 0,
    [Rate3Divide] decimal(18,6) NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NULL DEFAULT 0,
    [OrderTypeID] bigint NULL DEFAULT 0,
    [PackageTypeID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderInstruction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Active] int NULL DEFAULT 0,
    [Sorting] int NULL DEFAULT 0,
    [IsDefault] int NULL DEFAULT 0,
    [Instruction] nvarchar(255) NULL,
    [CreatedBy] bigint NULL DEFAULT 0,
    [CreateDate] datetime NULL,
    [UpdatedBy] bigint NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [IsAutoPrint] int NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [PrintPosition] int NULL DEFAULT 0
)
GO

CREATE TABLE [PurchaseOrderLabTest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderLineID] bigint NULL DEFAULT 0,
    [TestID] bigint NULL DEFAULT 0,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [UnitCost] decimal(18,6) NULL DEFAULT 0,
    [ExtCost] decimal(18,6) NULL DEFAULT 0,
    [TaxAmount] decimal(18,6) NULL DEFAULT 0,
    [TaxID] bigint NULL DEFAULT 0,
    [PurchaseCategoryID] bigint NULL DEFAULT 0,
    [LineTotal] decimal(18,6) NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [ManualPrice] int NULL DEFAULT 0,
    [QtyReceived] decimal(18,6) NULL DEFAULT 0,
    [QtyBackOrder] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorInvoicePurchaseOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Amount] decimal(18,6) NULL DEFAULT 0,
    [CreditorInvoiceID] bigint NULL DEFAULT 0,
    [PurchaseOrderID] bigint NULL DEFAULT 0
)
GO

-- Sales orders: quotes and templates (their lines share the order lines' SQL), batch lines, bulk
-- slip delivery runs, extra charges, import exceptions, line audit, template schedules, point of
-- sale, cash receipts of sales, employees.
CREATE TABLE [SalesOrder_Quote] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FinancialStatusID] bigint NULL DEFAULT 0,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [OrderNo] nvarchar(255) NULL,
    [BackOrderNo] nvarchar(255) NULL,
    [OrderDate] datetime NULL,
    [CustomerID] bigint NULL DEFAULT 0,
    [ProspectID] bigint NULL DEFAULT 0,
    [EmployeeID] bigint NULL DEFAULT 0,
    [CustomerReference] nvarchar(255) NULL,
    [Reference] nvarchar(255) NULL,
    [CustomerPickupFlag] int NULL DEFAULT 0,
    [DestinationID] bigint NULL DEFAULT 0,
    [DestinationManAddress] int NULL DEFAULT 0,
    [DestinationName] nvarchar(255) NULL,
    [DestinationAddressID] bigint NULL DEFAULT 0,
    [DestinationContactName] nvarchar(255) NULL,
    [DestinationTelephoneNo] nvarchar(255) NULL,
    [DestinationAreaID] bigint NULL DEFAULT 0,
    [DeliveryFlag] int NULL DEFAULT 0,
    [DeliveryDate] datetime NULL,
    [DeliveryTimeFrom] datetime NULL,
    [DeliveryTimeTo] datetime NULL,
    [WarehouseID] bigint NULL DEFAULT 0,
    [DispatchBinID] bigint NULL DEFAULT 0,
    [OperationalStatusID] bigint NULL DEFAULT 0,
    [Instructions] nvarchar(max) NULL,
    [OrderPrinted] int NULL DEFAULT 0,
    [DespatchDockedPrinted] int NULL DEFAULT 0,
    [AllowPartialBackorders] int NULL DEFAULT 0,
    [Operator] nvarchar(255) NULL,
    [SubTotal] decimal(18,6) NULL DEFAULT 0,
    [LocalSubTotal] decimal(18,6) NULL DEFAULT 0,
    [TotalExtraCharges] decimal(18,6) NULL DEFAULT 0,
    [LocalTotalExtraCharges] decimal(18,6) NULL DEFAULT 0,
    [Tax] decimal(18,6) NULL DEFAULT 0,
    [LocalTax] decimal(18,6) NULL DEFAULT 0,
    [TotalAmount] decimal(18,6) NULL DEFAULT 0,
    [LocalTotalAmount] decimal(18,6) NULL DEFAULT 0,
    [ExciseDutyAmount] decimal(18,6) NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [ChargeZoneID] bigint NULL DEFAULT 0,
    [DeliveryRunID] bigint NULL DEFAULT 0,
    [ConsignmentReference] nvarchar(255) NULL,
    [DateEntered] datetime NULL,
    [EnteredByID] bigint NULL DEFAULT 0,
    [SalesmanID] bigint NULL DEFAULT 0,
    [SalesAreaID] bigint NULL DEFAULT 0,
    [TaxExemptFlag] int NULL DEFAULT 0,
    [TaxExempt] nvarchar(255) NULL,
    [CarrierID] bigint NULL DEFAULT 0,
    [IsDirectInvoice] int NULL DEFAULT 0,
    [IsCreditNote] int NULL DEFAULT 0,
    [CreditStock] int NULL DEFAULT 0,
    [CreditInvoiceID] bigint NULL DEFAULT 0,
    [CreditReasonID] bigint NULL DEFAULT 0,
    [DespatchDate] datetime NULL,
    [InvoiceDate] datetime NULL,
    [TaxTypeID] bigint NULL DEFAULT 0,
    [DeliveryRequired] int NULL DEFAULT 0,
    [NumField1] bigint NULL DEFAULT 0,
    [NumField2] bigint NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL,
    [TextField2] nvarchar(255) NULL,
    [TextField3] nvarchar(255) NULL,
    [FlagField1] int NULL DEFAULT 0,
    [FlagField2] int NULL DEFAULT 0,
    [SubcontractorID] bigint NULL DEFAULT 0,
    [TransportModeID] bigint NULL DEFAULT 0,
    [InvoiceID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderLine_Quote] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NULL,
    [LineTypeID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductUOMID] bigint NULL DEFAULT 0,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyShipped] decimal(18,6) NULL DEFAULT 0,
    [BackOrderQty] decimal(18,6) NULL DEFAULT 0,
    [LineCompleted] int NULL DEFAULT 0,
    [UnitCost] decimal(18,6) NULL DEFAULT 0,
    [TaxID] bigint NULL DEFAULT 0,
    [ExciseID] bigint NULL DEFAULT 0,
    [ExciseUnit] decimal(18,6) NULL DEFAULT 0,
    [ExciseRate] decimal(18,6) NULL DEFAULT 0,
    [TaxRate] decimal(18,6) NULL DEFAULT 0,
    [Tax] decimal(18,6) NULL DEFAULT 0,
    [LineTotal] decimal(18,6) NULL DEFAULT 0,
    [LineExtension] decimal(18,6) NULL DEFAULT 0,
    [LocalLineExtension] decimal(18,6) NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL,
    [Tint] nvarchar(255) NULL,
    [InvoiceLineID] bigint NULL DEFAULT 0,
    [ConsolidPickingSlipID] bigint NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [DiscPercentage] decimal(18,6) NULL DEFAULT 0,
    [DiscountAmount] decimal(18,6) NULL DEFAULT 0,
    [UnitPrice] decimal(18,6) NULL DEFAULT 0,
    [LocalUnitPrice] decimal(18,6) NULL DEFAULT 0,
    [DespatchDate] datetime NULL,
    [ManualPrice] int NULL DEFAULT 0,
    [CataloguePrice] int NULL DEFAULT 0,
    [UnitPriceInclTax] decimal(18,6) NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NULL,
    [PromotionPriceID] bigint NULL DEFAULT 0,
    [KiloPriced] int NULL DEFAULT 0,
    [TotalWeightEntered] int NULL DEFAULT 0,
    [PricingEffectiveID] bigint NULL DEFAULT 0,
    [OnCostFreight] decimal(18,6) NULL DEFAULT 0,
    [TotalWeight] decimal(18,6) NULL DEFAULT 0,
    [TotalVolume] decimal(18,6) NULL DEFAULT 0,
    [ManualCost] int NULL DEFAULT 0,
    [UnitPriceDiscPerc] decimal(18,6) NULL DEFAULT 0,
    [SystemPrice] decimal(18,6) NULL DEFAULT 0,
    [PromoDiscValue] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrder_Template] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderNo] nvarchar(255) NULL,
    [CustomerID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [IsCreditNote] int NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderLine_Template] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [LineNumber] nvarchar(255) NULL,
    [LineTypeID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductUOMID] bigint NULL DEFAULT 0,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyShipped] decimal(18,6) NULL DEFAULT 0,
    [BackOrderQty] decimal(18,6) NULL DEFAULT 0,
    [LineCompleted] int NULL DEFAULT 0,
    [UnitCost] decimal(18,6) NULL DEFAULT 0,
    [TaxID] bigint NULL DEFAULT 0,
    [ExciseID] bigint NULL DEFAULT 0,
    [ExciseUnit] decimal(18,6) NULL DEFAULT 0,
    [ExciseRate] decimal(18,6) NULL DEFAULT 0,
    [TaxRate] decimal(18,6) NULL DEFAULT 0,
    [Tax] decimal(18,6) NULL DEFAULT 0,
    [LineTotal] decimal(18,6) NULL DEFAULT 0,
    [LineExtension] decimal(18,6) NULL DEFAULT 0,
    [LocalLineExtension] decimal(18,6) NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL,
    [Tint] nvarchar(255) NULL,
    [InvoiceLineID] bigint NULL DEFAULT 0,
    [ConsolidPickingSlipID] bigint NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [DiscPercentage] decimal(18,6) NULL DEFAULT 0,
    [DiscountAmount] decimal(18,6) NULL DEFAULT 0,
    [UnitPrice] decimal(18,6) NULL DEFAULT 0,
    [LocalUnitPrice] decimal(18,6) NULL DEFAULT 0,
    [DespatchDate] datetime NULL,
    [ManualPrice] int NULL DEFAULT 0,
    [CataloguePrice] int NULL DEFAULT 0,
    [UnitPriceInclTax] decimal(18,6) NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NULL,
    [PromotionPriceID] bigint NULL DEFAULT 0,
    [KiloPriced] int NULL DEFAULT 0,
    [TotalWeightEntered] int NULL DEFAULT 0,
    [PricingEffectiveID] bigint NULL DEFAULT 0,
    [OnCostFreight] decimal(18,6) NULL DEFAULT 0,
    [TotalWeight] decimal(18,6) NULL DEFAULT 0,
    [TotalVolume] decimal(18,6) NULL DEFAULT 0,
    [ManualCost] int NULL DEFAULT 0,
    [UnitPriceDiscPerc] decimal(18,6) NULL DEFAULT 0,
    [SystemPrice] decimal(18,6) NULL DEFAULT 0,
    [PromoDiscValue] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderTemplateSchedule] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderTemplateID] bigint NULL DEFAULT 0,
    [StartDate] datetime NULL,
    [FrequencyWeeks] int NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderTemplateScheduleDays] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderTemplateScheduleID] bigint NULL DEFAULT 0,
    [DayOfWeekEnum] int NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderBatchDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [SalesOrderLineID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatchID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [MfgDate] datetime NULL,
    [ProdWHBatchBinID] bigint NULL DEFAULT 0,
    [SOHQtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyShipped] decimal(18,6) NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [QtyPicked] decimal(18,6) NULL DEFAULT 0,
    [PickedFlag] int NULL DEFAULT 0,
    [ScannedFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderBulkSlipDelivRun] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderBulkSlipID] bigint NULL DEFAULT 0,
    [DeliveryRunID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderExtraCharge] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Tax] decimal(18,6) NULL DEFAULT 0,
    [ChargeTotal] decimal(18,6) NULL DEFAULT 0,
    [DiscAmount] decimal(18,6) NULL DEFAULT 0,
    [ChargeID] bigint NULL DEFAULT 0,
    [ChargeTaxID] bigint NULL DEFAULT 0,
    [SalesOrderID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderExtraCharge_Quote] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Tax] decimal(18,6) NULL DEFAULT 0,
    [ChargeTotal] decimal(18,6) NULL DEFAULT 0,
    [DiscAmount] decimal(18,6) NULL DEFAULT 0,
    [ChargeID] bigint NULL DEFAULT 0,
    [ChargeTaxID] bigint NULL DEFAULT 0,
    [SalesOrderID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderImportExceptions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SalesOrderID] bigint NULL DEFAULT 0,
    [RawDataLine] nvarchar(max) NULL,
    [ErrorMessage] nvarchar(max) NULL,
    [FileName] nvarchar(255) NULL,
    [SalesOrderImportExceptionTypeID] bigint NULL DEFAULT 0,
    [LogWhen] datetime NULL,
    [IsExceptionCleared] int NULL DEFAULT 0
)
GO

CREATE TABLE [SalesOrderLineAudit] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OrderLineID] bigint NULL DEFAULT 0,
    [DateChange] datetime NULL,
    [PreviousPrice] decimal(18,6) NULL DEFAULT 0,
    [NewPrice] decimal(18,6) NULL DEFAULT 0,
    [PreviousOrdered] decimal(18,6) NULL DEFAULT 0,
    [OrderedQty] decimal(18,6) NULL DEFAULT 0,
    [PrevUOMID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [PrevDiscountPrec] decimal(18,6) NULL DEFAULT 0,
    [DiscountPerc] decimal(18,6) NULL DEFAULT 0,
    [UserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [POSDataBinding] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferencePropertyName] nvarchar(255) NULL,
    [BindingDataSource] nvarchar(255) NULL,
    [BindingMember] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [State] int NULL DEFAULT 0,
    [FullDescription] nvarchar(255) NULL,
    [ReferenceTypeID] int NULL DEFAULT 0,
    [ReferenceID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [POSParkedSalesOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeID] int NULL DEFAULT 0,
    [SalesOrderID] int NULL DEFAULT 0,
    [ParkedDateTime] datetime NULL,
    [MachineName] nvarchar(255) NULL
)
GO

CREATE TABLE [POSProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceTypeID] int NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [SQLFilter] nvarchar(255) NULL
)
GO

CREATE TABLE [POSProductGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSProductID] bigint NULL DEFAULT 0,
    [POSGroupID] bigint NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_CashReceiptsHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AfterpayOrderNo] nvarchar(255) NULL,
    [AutoCalculateFlag] int NULL DEFAULT 0,
    [BankAccountID] bigint NULL DEFAULT 0,
    [BatchReferenceNo] nvarchar(255) NULL,
    [ChangeGiven] decimal(18,6) NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreditCardExpiryDate] datetime NULL,
    [CreditCardNameOnCard] nvarchar(255) NULL,
    [CreditCardNo] nvarchar(255) NULL,
    [CreditCardTypeID] bigint NULL DEFAULT 0,
    [CurrencyID] bigint NULL DEFAULT 0,
    [CustomerID] bigint NULL DEFAULT 0,
    [DDChequeBank] nvarchar(255) NULL,
    [DDChequeBSB_Branch] nvarchar(255) NULL,
    [DDChequeReferenceNo] nvarchar(255) NULL,
    [DDPayeeName] nvarchar(255) NULL,
    [ExchangeRate] decimal(18,6) NULL DEFAULT 0,
    [FolioNo] nvarchar(255) NULL,
    [GLPeriodID] bigint NULL DEFAULT 0,
    [IsDistributed] int NULL DEFAULT 0,
    [IsPercentageDiscount] int NULL DEFAULT 0,
    [ParentFlag] int NULL DEFAULT 0,
    [PaymentMethodID] bigint NULL DEFAULT 0,
    [PaymentReference] nvarchar(255) NULL,
    [ProFormaInvoiceID] bigint NULL DEFAULT 0,
    [ReceiptDate] datetime NULL,
    [ReceiptNo] nvarchar(255) NULL,
    [ReconciliatedFlag] int NULL DEFAULT 0,
    [SettlementDiscount] decimal(18,6) NULL DEFAULT 0,
    [StatusID] bigint NULL DEFAULT 0,
    [TotalAmount] decimal(18,6) NULL DEFAULT 0,
    [UnAllocatedAdjustment] decimal(18,6) NULL DEFAULT 0,
    [UnAllocatedCash] decimal(18,6) NULL DEFAULT 0,
    [UnAllocatedDiscount] decimal(18,6) NULL DEFAULT 0,
    [VoucherID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [BankDepositID] bigint NULL DEFAULT 0,
    [GUID] nvarchar(50) NULL
)
GO

CREATE TABLE [Employee] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeNo] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0,
    [IsCounterStaff] int NULL DEFAULT 0,
    [CardNumber] nvarchar(255) NULL,
    [SalesmanID] bigint NULL DEFAULT 0,
    [EmployeeTypeID] bigint NULL DEFAULT 0,
    [AddressID] bigint NULL DEFAULT 0,
    [PricingDebtorID] bigint NULL DEFAULT 0,
    [MaxDiscount] decimal(18,6) NULL DEFAULT 0,
    [DefaultWarehouseID] bigint NULL DEFAULT 0,
    [DefaultDepotID] bigint NULL DEFAULT 0
)
GO

-- Stock movements, regrades, re-orders, stocktakes and record transfers.
CREATE TABLE [StockMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockMovementNo] nvarchar(255) NULL,
    [StockMovementDate] datetime NULL,
    [PrincipalID] bigint NULL DEFAULT 0,
    [FromWarehouseID] bigint NULL DEFAULT 0,
    [ToWarehouseID] bigint NULL DEFAULT 0,
    [CreatedDateTime] datetime NULL,
    [UserID] bigint NULL DEFAULT 0,
    [StatusID] bigint NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [FromWhsAreaID] bigint NULL DEFAULT 0,
    [FromWorkCentreID] bigint NULL DEFAULT 0,
    [ToWhsAreaID] bigint NULL DEFAULT 0,
    [ToWorkCentreID] bigint NULL DEFAULT 0,
    [AssignedToID] bigint NULL DEFAULT 0,
    [ReplenishMethodID] bigint NULL DEFAULT 0,
    [ProdReportGroupID] bigint NULL DEFAULT 0,
    [StockMovementType] int NULL DEFAULT 0,
    [KitProductID] bigint NULL DEFAULT 0,
    [KitBinLocationID] bigint NULL DEFAULT 0,
    [KitQuantity] decimal(18,6) NULL DEFAULT 0,
    [ConvertProduct] int NULL DEFAULT 0,
    [MfgDate] datetime NULL,
    [SellPrice] decimal(18,6) NULL DEFAULT 0,
    [ActualMovementDate] datetime NULL,
    [PriorityOption] int NULL DEFAULT 0,
    [IsReplenishmentFlag] int NULL DEFAULT 0,
    [AllowMoveFromPackagesFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [StockMovementLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [TransferQty] decimal(18,6) NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [StockMovementID] bigint NULL DEFAULT 0,
    [ToProductID] bigint NULL DEFAULT 0,
    [ProductCost] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [StockMovementBatchDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockMovementLineID] bigint NULL DEFAULT 0,
    [StockMovementID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [MfgDate] datetime NULL,
    [UseByDate] datetime NULL,
    [TransferQty] decimal(18,6) NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [FromProdWHBatchBinID] bigint NULL DEFAULT 0,
    [ToBinLocationID] bigint NULL DEFAULT 0,
    [NewGradeID] bigint NULL DEFAULT 0,
    [RegradeReasonID] bigint NULL DEFAULT 0,
    [ManualReason] nvarchar(255) NULL,
    [ToProductID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [FromSOHQtyPicked] decimal(18,6) NULL DEFAULT 0,
    [ToSOHQtyPutAway] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyReserved] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [StockRegradeLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RegradeID] bigint NULL DEFAULT 0,
    [LineNumber] int NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [MfgDate] datetime NULL,
    [UseByDate] datetime NULL,
    [Serial_Batch] nvarchar(255) NULL,
    [OldGradeID] bigint NULL DEFAULT 0,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [NewGradeID] bigint NULL DEFAULT 0,
    [SOHRegradeQty] decimal(18,6) NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [StockNotesID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StockReOrderWarehouse] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockReOrderID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StockReOrderLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockReOrderID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductUOMID] bigint NULL DEFAULT 0,
    [OrderQty] decimal(18,6) NULL DEFAULT 0,
    [SupplierID] bigint NULL DEFAULT 0,
    [CostPrice] decimal(18,6) NULL DEFAULT 0,
    [PurchaseUOMID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [ManuallyAddedLine] int NULL DEFAULT 0,
    [StorageUOMID] bigint NULL DEFAULT 0,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [InTransitQty] decimal(18,6) NULL DEFAULT 0,
    [CommittedQty] decimal(18,6) NULL DEFAULT 0,
    [OnOrderQty] decimal(18,6) NULL DEFAULT 0,
    [MinStockLevel] decimal(18,6) NULL DEFAULT 0,
    [MaxStockLevel] decimal(18,6) NULL DEFAULT 0,
    [CalcReorder] decimal(18,6) NULL DEFAULT 0,
    [StorageConversion] decimal(18,6) NULL DEFAULT 0,
    [StorageQty] decimal(18,6) NULL DEFAULT 0,
    [SourceSOHQty] decimal(18,6) NULL DEFAULT 0,
    [SourceAvailQty] decimal(18,6) NULL DEFAULT 0,
    [OrdersOnTheWay] decimal(18,6) NULL DEFAULT 0,
    [WIPQty] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [StockReOrderDocuments] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockReOrderID] bigint NULL DEFAULT 0,
    [DocumentID] bigint NULL DEFAULT 0,
    [DocumentTypeID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeAccessRating] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AccessRatingID] bigint NULL DEFAULT 0,
    [StocktakeID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeDepartment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeID] int NULL DEFAULT 0,
    [DepartmentID] int NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeProduct] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeID] bigint NULL DEFAULT 0,
    [WHBatchBinID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [Serial_Batch] nvarchar(255) NULL,
    [SOHQty] decimal(18,6) NULL DEFAULT 0,
    [CountQty] decimal(18,6) NULL DEFAULT 0,
    [PageNo] bigint NULL DEFAULT 0,
    [LineNo] bigint NULL DEFAULT 0,
    [LineNotes] nvarchar(max) NULL,
    [JobID] bigint NULL DEFAULT 0,
    [BatchCardID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [PreCounted] int NULL DEFAULT 0,
    [WIPQty] decimal(18,6) NULL DEFAULT 0,
    [ManualReason] nvarchar(255) NULL,
    [ReasonID] bigint NULL DEFAULT 0,
    [ProductCost] decimal(18,6) NULL DEFAULT 0,
    [StockNotesID] nvarchar(255) NULL,
    [AssignedToID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeLineCount] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeID] bigint NULL DEFAULT 0,
    [StocktakeLineID] bigint NULL DEFAULT 0,
    [CountQty] decimal(18,6) NULL DEFAULT 0,
    [EnteredByID] bigint NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UOMID] bigint NULL DEFAULT 0,
    [EnteredQty] decimal(18,6) NULL DEFAULT 0,
    [LocationID] bigint NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL
)
GO

CREATE TABLE [StocktakeWIPAffected] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeID] bigint NULL DEFAULT 0,
    [StocktakeLineID] bigint NULL DEFAULT 0,
    [BatchCardID] bigint NULL DEFAULT 0,
    [JobID] bigint NULL DEFAULT 0,
    [AlterQty] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [RMS_Transfers] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RecordID] bigint NULL DEFAULT 0,
    [OldWarehouseID] bigint NULL DEFAULT 0,
    [NewWarehouseID] bigint NULL DEFAULT 0,
    [OldLocationID] bigint NULL DEFAULT 0,
    [NewLocationID] bigint NULL DEFAULT 0,
    [TransferDate] datetime NULL,
    [CompletionDate] datetime NULL,
    [UserID] bigint NULL DEFAULT 0,
    [Status] int NULL DEFAULT 0,
    [CurStatusID] bigint NULL DEFAULT 0,
    [PrevStatusID] bigint NULL DEFAULT 0,
    [Descendants] int NULL DEFAULT 0,
    [Details] nvarchar(max) NULL,
    [ParentTfrID] bigint NULL DEFAULT 0,
    [EmployeeID] bigint NULL DEFAULT 0
)
GO

-- Put-away and picking: put-aways, manufacturing pick jobs, parts used and colours of jobs,
-- production line groups, master batches; asset products.
CREATE TABLE [WMS_PutAway] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PutAwayNo] nvarchar(255) NULL,
    [PutAwayDate] datetime NULL,
    [StatusID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductGroupID] bigint NULL DEFAULT 0,
    [MfgJobID] bigint NULL DEFAULT 0,
    [BatchCardID] bigint NULL DEFAULT 0,
    [StockOrderID] bigint NULL DEFAULT 0,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [SystemType] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [EnteredByID] bigint NULL DEFAULT 0,
    [Instructions] nvarchar(max) NULL,
    [PrintedFlag] int NULL DEFAULT 0,
    [AssignedToID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PutAwayLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [StockQty] decimal(18,6) NULL DEFAULT 0,
    [PickedQty] decimal(18,6) NULL DEFAULT 0,
    [PutAwayID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_PutAwayBatchBin] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PutAwayID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [SerialBatch] nvarchar(255) NULL,
    [StockQty] decimal(18,6) NULL DEFAULT 0,
    [PickedQty] decimal(18,6) NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [MixName] nvarchar(255) NULL,
    [IssueNo] int NULL DEFAULT 0,
    [StockNotesID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_PickJob] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NULL DEFAULT 0,
    [PickDate] datetime NULL,
    [EnteredByID] bigint NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [StatusID] bigint NULL DEFAULT 0,
    [PickQty] decimal(18,6) NULL DEFAULT 0,
    [PickNumber] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [OutstandingFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_PickJobLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LineNumber] nvarchar(255) NULL,
    [PickJobID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductUOMID] bigint NULL DEFAULT 0,
    [Quantity] decimal(18,6) NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_PickJobBatchBin] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PickJobID] bigint NULL DEFAULT 0,
    [PickJobLineID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [SerialBatch] nvarchar(255) NULL,
    [BinLocationID] bigint NULL DEFAULT 0,
    [Quantity] decimal(18,6) NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [ProdWHBatchBinID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_JobPartsUsed] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [PickedQty] decimal(18,6) NULL DEFAULT 0,
    [UsedQty] decimal(18,6) NULL DEFAULT 0,
    [WorkCentreID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL
)
GO

CREATE TABLE [MFG_JobProductColour] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NULL DEFAULT 0,
    [ProductColourObjectID] bigint NULL DEFAULT 0,
    [ProductMaterialID] bigint NULL DEFAULT 0,
    [IsAllMaterials] int NULL DEFAULT 0,
    [ProductColourID] bigint NULL DEFAULT 0,
    [AutoSubstituteOnChangeOfColour] int NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_ProductionLineGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductGroupID] bigint NULL DEFAULT 0,
    [ProductionLineID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_MasterBatch] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchNumber] nvarchar(255) NULL,
    [DoNotSchedule] int NULL DEFAULT 0,
    [EnteredByID] bigint NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [FMWorkCentreID] bigint NULL DEFAULT 0,
    [FormulaID] bigint NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [ProcedureID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [Quantity] decimal(18,6) NULL DEFAULT 0,
    [SalesOrderLineID] bigint NULL DEFAULT 0,
    [ScheduleDueDate] datetime NULL,
    [ScheduleStartDate] datetime NULL,
    [StatusID] bigint NULL DEFAULT 0,
    [TopMostMasterBatchID] bigint NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [AMS_Product] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CategoryID] bigint NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Manufacturer] nvarchar(255) NULL,
    [Brand] nvarchar(255) NULL,
    [Model] nvarchar(255) NULL,
    [BookDeprMethodID] bigint NULL DEFAULT 0,
    [BookDeprRate] decimal(18,6) NULL DEFAULT 0,
    [BookDeprYears] decimal(18,6) NULL DEFAULT 0,
    [TaxDeprMethodID] bigint NULL DEFAULT 0,
    [TaxDeprRate] decimal(18,6) NULL DEFAULT 0,
    [TaxDeprYears] decimal(18,6) NULL DEFAULT 0,
    [TaxSameAsBook] int NULL DEFAULT 0,
    [Active] int NULL DEFAULT 0,
    [GLAccountID] bigint NULL DEFAULT 0,
    [SupplierID] bigint NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [AMS_Product_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AMS_ProductID] bigint NULL DEFAULT 0,
    [LanguageID] bigint NULL DEFAULT 0,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(255) NULL,
    [Manufacturer] nvarchar(255) NULL,
    [Brand] nvarchar(255) NULL,
    [Model] nvarchar(255) NULL
)
GO

-- What the PDAs hand the server (picks, receipts, movements, purchase orders, photos, label
-- checks); the server queue processes and deletes them.
CREATE TABLE [ServerCustomerOrderPick] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [DispatchBinID] bigint NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [ServerCustomerOrderPickBatches] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [CustomerOrderLineID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [BinLocationID] bigint NULL DEFAULT 0,
    [StockBinLocationID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [NotesID] bigint NULL DEFAULT 0,
    [StockNotes] nvarchar(max) NULL,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyPicked] decimal(18,6) NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NULL DEFAULT 0,
    [PickedFlag] int NULL DEFAULT 0,
    [CreateSerial] int NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [ScannedFlag] int NULL DEFAULT 0,
    [PickUOMPickedQty] decimal(18,6) NULL DEFAULT 0,
    [PickUOMShippedQty] decimal(18,6) NULL DEFAULT 0,
    [PickProdAltUOMID] bigint NULL DEFAULT 0,
    [LabelPrintCount] int NULL DEFAULT 0
)
GO

CREATE TABLE [ServerCustomerOrderPickCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [ChargeID] bigint NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NULL DEFAULT 0,
    [ChargeUOMID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerCustomerOrderPickShipment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [Qty] int NULL DEFAULT 0,
    [PackageTypeID] bigint NULL DEFAULT 0,
    [Weight] decimal(18,6) NULL DEFAULT 0,
    [Length] decimal(18,6) NULL DEFAULT 0,
    [Width] decimal(18,6) NULL DEFAULT 0,
    [Height] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [ServerCustomerOrderPickTraceOut] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CustomerOrderID] bigint NULL DEFAULT 0,
    [CustomerOrderLineID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [AuthorisedUserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerCustomerOrderBulkPick] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BulkPickSlipID] bigint NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [DispatchBinID] bigint NULL DEFAULT 0,
    [ShortPickFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [ServerCustomerOrderBulkPickBatches] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BulkPickSlipID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [ProductUOMID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [StockBinLocationID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [QtyPicked] decimal(18,6) NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NULL DEFAULT 0,
    [PickedFlag] int NULL DEFAULT 0,
    [CrossDockFlag] int NULL DEFAULT 0,
    [CNItemLineID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerSalesOrderBulkPick] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BulkPickSlipID] bigint NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [DispatchBinID] bigint NULL DEFAULT 0,
    [ShortPickFlag] int NULL DEFAULT 0
)
GO

CREATE TABLE [ServerSalesOrderBulkPickBatches] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BoxNumber] int NULL DEFAULT 0,
    [BulkPickSlipID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [QtyShipped] decimal(18,6) NULL DEFAULT 0,
    [QtyPicked] decimal(18,6) NULL DEFAULT 0,
    [PickedFlag] int NULL DEFAULT 0,
    [ProductUOMID] bigint NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerStockMovementPick] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockMovementID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerStockMovementPickBatches] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockMovementID] bigint NULL DEFAULT 0,
    [StockMovementLineID] bigint NULL DEFAULT 0,
    [FromProdWHBatchBinID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [GradeID] bigint NULL DEFAULT 0,
    [NewGradeID] bigint NULL DEFAULT 0,
    [SOHQuantity] decimal(18,6) NULL DEFAULT 0,
    [ToBinLocationID] bigint NULL DEFAULT 0,
    [TransferQty] decimal(18,6) NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [FromSOHQtyPicked] decimal(18,6) NULL DEFAULT 0,
    [ToSOHQtyPutAway] decimal(18,6) NULL DEFAULT 0
)
GO

CREATE TABLE [ServerStockOrderReceipt] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [IsNew] int NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [CustomerReference] nvarchar(255) NULL,
    [Instructions] nvarchar(max) NULL,
    [DeliveryDocketNo] nvarchar(255) NULL
)
GO

CREATE TABLE [ServerStockOrderReceiptBatches] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [QtyOrdered] decimal(18,6) NULL DEFAULT 0,
    [QtyReceived] decimal(18,6) NULL DEFAULT 0,
    [SOHQtyReceived] decimal(18,6) NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [BinLocationID] bigint NULL DEFAULT 0,
    [ScannedFlag] int NULL DEFAULT 0,
    [PDAStockOrderBatchDetailID] bigint NULL DEFAULT 0,
    [StockNotesID] bigint NULL DEFAULT 0,
    [StockNotes] nvarchar(max) NULL
)
GO

CREATE TABLE [ServerStockOrderReceiptCharges] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [ChargeID] bigint NULL DEFAULT 0,
    [ChargeQuantity] decimal(18,6) NULL DEFAULT 0,
    [ChargeUOMID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerStockOrderReceiptPackages] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [PackageNumberID] bigint NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [PalletNo] nvarchar(255) NULL,
    [PackageTypeID] bigint NULL DEFAULT 0,
    [BinLocationID] bigint NULL DEFAULT 0,
    [Slipsheet] int NULL DEFAULT 0
)
GO

CREATE TABLE [ServerStockOrderAnswer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StockOrderID] bigint NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [StockOrderBatchDetailID] bigint NULL DEFAULT 0,
    [QuestionID] bigint NULL DEFAULT 0,
    [DisplayOrder] int NULL DEFAULT 0,
    [AnswerTime] datetime NULL,
    [AnswerType] int NULL DEFAULT 0,
    [TextAnswer] nvarchar(max) NULL,
    [NumericAnswer] decimal(18,6) NULL DEFAULT 0,
    [IncorrectAnswer] bit NULL DEFAULT 0,
    [PackageID] bigint NULL DEFAULT 0,
    [StockNotesID] bigint NULL DEFAULT 0,
    [EnteredByID] bigint NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerStockOrderPhoto] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(255) NULL,
    [StockOrderID] bigint NULL DEFAULT 0,
    [StockOrderLineID] bigint NULL DEFAULT 0,
    [PhotoData] varbinary(max) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NULL DEFAULT 0,
    [StockOrderAnswerID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerPurchaseOrder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [OrderNo] nvarchar(255) NULL,
    [BackOrderNo] nvarchar(255) NULL,
    [OrderDate] datetime NULL,
    [DateWanted] datetime NULL,
    [AllowBackOrderFlag] int NULL DEFAULT 0,
    [PrincipalID] bigint NULL DEFAULT 0,
    [WarehouseID] bigint NULL DEFAULT 0,
    [SupplierID] bigint NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [DeliveryDocketNo] nvarchar(255) NULL,
    [StatusID] bigint NULL DEFAULT 0,
    [ReceiptDate] datetime NULL,
    [UserID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerPurchaseOrderBinLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PurchaseOrderID] bigint NULL DEFAULT 0,
    [PurchaseOrderLineID] bigint NULL DEFAULT 0,
    [ProductID] bigint NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [QtyReceived] decimal(18,6) NULL DEFAULT 0,
    [UOMID] bigint NULL DEFAULT 0,
    [GradeID] bigint NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MfgDate] datetime NULL,
    [BinLocationID] bigint NULL DEFAULT 0
)
GO

CREATE TABLE [ServerLabelVerification] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestID] bigint NULL DEFAULT 0,
    [BulkSlipID] bigint NULL DEFAULT 0,
    [ShortLabelVerifyFlag] int NULL DEFAULT 0
)
GO

-- Warehouse: the number series and grid queries that DBStructure's warehouse classes read.
-- Number series (clsCommonFunctions.GenerateNumber): NumField1 the length, NumField2 the first
-- number, TextField1/TextField2 the table and column, TextField3 the prefix.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'STOCK_PUTAWAY', 'Put-away number', 6, 1, 'WMS_PutAway', 'PutAwayNo', 'PA', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CUSTOMER_ORDER', 'Customer order number', 8, 1, 'CustomerOrder', 'OrderNo', 'CO', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CUSTOMER_ORDER_BULK_SLIP', 'Customer order bulk pick slip', 6, 1, 'CustomerOrderBulkSlip', 'SlipNumber', 'BP', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'STOCK_MOVEMENT', 'Stock movement number', 8, 1, 'StockMovement', 'StockMovementNo', 'SM', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'PRODUCT', 'Product code', 6, 1, 'Product', 'Code', '', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'PRODUCT_STYLE', 'Product style code', 6, 1, 'ProductStyle', 'Code', '', '')
-- Put-away (clsPutAway, clsPutAwayLine, clsPutAwayBatchBin). grdStockPutAwayGet: the free stock
-- of the put-away's bin, one row a batch; %JoinStockLevels% adds WHEN branches for a job's,
-- batch card's or order's quantity, %InnerJoins% the joins that limit the stock to them,
-- %Generate_Where% " AND ..." filters on principal, product group and product.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdStockPutAwayGet',
 'SELECT * FROM (SELECT 0 AS [ID], 0 AS [PutAwayID], [WMS_ProdWHBatchBin].[ID] AS [ProdWHBatchBinID], [WMS_ProdWHBatchBin].[PrincipalID], [WMS_ProdWHBatchBin].[ProductID],
 [Product].[Code] AS [ProductCode], [Product].[ShortDescription] AS [ProductDesc], [Product].[ProductGroupID], [WMS_ProdWHBatchBin].[Serial_Batch] AS [SerialBatch],
 [WMS_ProdWHBatchBin].[GradeID], [WMS_ProdWHBatchBin].[UseByDate], [WMS_ProdWHBatchBin].[MfgDate], [WMS_ProdWHBatchBin].[StockNotesID],
 CASE WHEN 1 = 0 THEN 0 %JoinStockLevels% ELSE [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] END AS [StockQty],
 0 AS [PickedQty], 0 AS [BinLocationID], '''' AS [BinLocationCode], '''' AS [BinLocationDesc], 0 AS [BinIsFull], 0 AS [QtyUsedNow], 0 AS [PackageID], 0 AS [PackageQty],
 %IsSelected% AS [IsSelected], 0 AS [IsProcessed], 0 AS [UOMID] %BatchCardFields%
 FROM [WMS_ProdWHBatchBin] INNER JOIN [Product] ON [Product].[ID] = [WMS_ProdWHBatchBin].[ProductID] %InnerJoins%
 WHERE [WMS_ProdWHBatchBin].[WarehouseID] = %WarehouseID% AND [WMS_ProdWHBatchBin].[BinLocationID] = %BinLocationID%
 AND [WMS_ProdWHBatchBin].[SOHQty] - [WMS_ProdWHBatchBin].[ReservedQty] > 0) AS [Stock] WHERE 1 = 1 %Generate_Where% ',
 '[ProductCode], [SerialBatch]')
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdStockPutawayProduct',
 'SELECT [WMS_PutAwayLine].[ID], [WMS_PutAwayLine].[PutAwayID], [WMS_PutAwayLine].[PrincipalID], [WMS_PutAwayLine].[ProductID], [Product].[Code] AS [ProductCode],
 [Product].[ShortDescription] AS [ProductDesc], [Product].[ProductGroupID], [WMS_PutAwayLine].[UOMID], [WMS_PutAwayLine].[StockQty], [WMS_PutAwayLine].[PickedQty], %IsSelected% AS [IsSelected]
 FROM [WMS_PutAwayLine] LEFT JOIN [Product] ON [Product].[ID] = [WMS_PutAwayLine].[ProductID] WHERE [WMS_PutAwayLine].[PutAwayID] = %PutAwayID% ',
 '[Product].[Code]')
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdStockPutawayBatchBin',
 'SELECT [WMS_PutAwayBatchBin].[ID], [WMS_PutAwayBatchBin].[PutAwayID], [WMS_PutAwayBatchBin].[PrincipalID], [WMS_PutAwayBatchBin].[ProductID], [Product].[Code] AS [ProductCode],
 [Product].[ShortDescription] AS [ProductDesc], 0 AS [ProdWHBatchBinID], [WMS_PutAwayBatchBin].[SerialBatch], [WMS_PutAwayBatchBin].[GradeID], [WMS_PutAwayBatchBin].[UseByDate],
 [WMS_PutAwayBatchBin].[MfgDate], [WMS_PutAwayBatchBin].[StockQty], [WMS_PutAwayBatchBin].[PickedQty], [WMS_PutAwayBatchBin].[BinLocationID], [WMS_BinLocation].[Code] AS [BinLocationCode],
 [WMS_BinLocation].[Description] AS [BinLocationDesc], 0 AS [BinIsFull], 0 AS [QtyUsedNow], [WMS_PutAwayBatchBin].[UOMID], [WMS_PutAwayBatchBin].[PackageID], 0 AS [PackageQty],
 [WMS_PutAwayBatchBin].[MixName], [WMS_PutAwayBatchBin].[IssueNo], [WMS_PutAwayBatchBin].[StockNotesID], 0 AS [IsProcessed]
 FROM [WMS_PutAwayBatchBin] LEFT JOIN [Product] ON [Product].[ID] = [WMS_PutAwayBatchBin].[ProductID] LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [WMS_PutAwayBatchBin].[BinLocationID]
 WHERE [WMS_PutAwayBatchBin].[PutAwayID] = %PutAwayID% ',
 '[Product].[Code], [WMS_BinLocation].[Code]')
-- The lines of the packages (pallets) a put-away moves: %OtherPackageID% lists ", <PackageID>" each.
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdStockPutawayPalletLines',
 'SELECT [WMS_PackageLine].* FROM [WMS_PackageLine] WHERE [WMS_PackageLine].[PackageID] IN (0 %OtherPackageID%) ', '[WMS_PackageLine].[ID]')
-- A stocktake's lines (clsStocktakeLine.GetStocktakeLines adds " AND ..." and the order).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdStocktakeLines',
 'SELECT [StocktakeLine].*, [Product].[Code] AS [ProductCode], [Product].[ShortDescription] AS [ProductDesc], [WMS_BinLocation].[Code] AS [BinLocationCode]
 FROM [StocktakeLine] LEFT JOIN [Product] ON [Product].[ID] = [StocktakeLine].[ProductID] LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StocktakeLine].[BinLocationID]
 WHERE [StocktakeLine].[StocktakeID] = %StocktakeID% ',
 '[StocktakeLine].[PageNo], [StocktakeLine].[LineNo]')
-- A stock order's pre-planned bins, the quantity as QtyPreBooked (clsStockOrderPrePlanning).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdStockOrderPrePlanningLines',
 'SELECT [StockOrderPrePlanning].[ID], [StockOrderPrePlanning].[StockOrderLineID], [StockOrderPrePlanning].[BinLocationID], [WMS_BinLocation].[Code] AS [BinLocationCode],
 [StockOrderPrePlanning].[Qty] AS [QtyPreBooked] FROM [StockOrderPrePlanning] INNER JOIN [StockOrderLine] ON [StockOrderLine].[ID] = [StockOrderPrePlanning].[StockOrderLineID]
 LEFT JOIN [WMS_BinLocation] ON [WMS_BinLocation].[ID] = [StockOrderPrePlanning].[BinLocationID] WHERE [StockOrderLine].[StockOrderID] = %StockOrderID% ORDER BY [StockOrderPrePlanning].[ID] ', '')
-- A batch of a product in a warehouse (clsProductWarehouseBatch.GetDetails adds "WHERE ProdWHBatchID = ...").
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('dtlProductWarehouseBatch',
 'SELECT * FROM (SELECT [WMS_ProdWHBatch].[ID] AS [ProdWHBatchID], [WMS_ProdWHBatch].[PrincipalID], [WMS_ProdWHBatch].[WarehouseID], [WMS_ProdWHBatch].[ProductID],
 [Product].[Code] AS [ProductCode], [Product].[LongDescription] AS [ProductDescription], [WMS_ProdWHBatch].[Serial_Batch], [WMS_ProdWHBatch].[GradeID],
 [WMS_ProdWHBatch].[UseByDate], [WMS_ProdWHBatch].[MfgDate], [WMS_ProdWHBatch].[SOHQty], [WMS_ProdWHBatch].[CommittedQty]
 FROM [WMS_ProdWHBatch] INNER JOIN [Product] ON [Product].[ID] = [WMS_ProdWHBatch].[ProductID]) AS [ProductWarehouseBatch] ', '')
-- The products of the orders to pick (%CustomerOrderIDs%) that their warehouse has too little free
-- stock of (clsCustomerOrderBulkSlip.FindInsufficientStock).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('grdCustmerOrderPickPrompt',
 'SELECT [Ordered].[WarehouseID], [Ordered].[PrincipalID], [Ordered].[ProductID], [Product].[Code] AS [ProductCode], [Product].[ShortDescription] AS [ProductDesc],
 [Ordered].[QtyOrdered], ISNULL([Stock].[FreeQty], 0) AS [QtyAvailable]
 FROM (SELECT [CustomerOrder].[WarehouseID], [CustomerOrder].[PrincipalID], [CustomerOrderLine].[ProductID], SUM([CustomerOrderLine].[SOHQuantity]) AS [QtyOrdered]
       FROM [CustomerOrderLine] INNER JOIN [CustomerOrder] ON [CustomerOrder].[ID] = [CustomerOrderLine].[CustomerOrderID]
       WHERE [CustomerOrder].[ID] IN (%CustomerOrderIDs%) GROUP BY [CustomerOrder].[WarehouseID], [CustomerOrder].[PrincipalID], [CustomerOrderLine].[ProductID]) AS [Ordered]
 INNER JOIN [Product] ON [Product].[ID] = [Ordered].[ProductID]
 LEFT JOIN (SELECT [WarehouseID], [PrincipalID], [ProductID], SUM([SOHQty] - [CommittedQty]) AS [FreeQty] FROM [WMS_ProdWHBatch] GROUP BY [WarehouseID], [PrincipalID], [ProductID]) AS [Stock]
 ON [Stock].[WarehouseID] = [Ordered].[WarehouseID] AND [Stock].[PrincipalID] = [Ordered].[PrincipalID] AND [Stock].[ProductID] = [Ordered].[ProductID]
 WHERE [Ordered].[QtyOrdered] > ISNULL([Stock].[FreeQty], 0) ', '')
-- The pick faces of products below their minimum (clsPickFaceReplenishment; it adds " WHERE 1 = 1 AND ..."):
-- the stock in the pick bin (SOHQty), what orders hold committed (QtyOrdered, PickQty), and what
-- brings the face to its minimum, or to its maximum with %ReplenishToMax% 1 (RequiredQty).
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement], [Order_By]) VALUES ('TaskActions_PickFaceReplenishListing',
 'SELECT * FROM (SELECT [Face].*, CASE WHEN %ReplenishToMax% = 1 THEN [Face].[MaxQuantity] ELSE [Face].[MinQuantity] END - [Face].[SOHQty] AS [RequiredQty]
 FROM (SELECT [PF].[ID], [PWH].[PrincipalID], [PWH].[ProductID], [Product].[Code] AS [ProductCode], [PWH].[WarehouseID], [PF].[BinLocationID], [PF].[MinQuantity], [PF].[MaxQuantity],
       ISNULL((SELECT SUM([Bin].[SOHQty]) FROM [WMS_ProdWHBatchBin] AS [Bin] WHERE [Bin].[PrincipalID] = [PWH].[PrincipalID] AND [Bin].[ProductID] = [PWH].[ProductID]
               AND [Bin].[WarehouseID] = [PWH].[WarehouseID] AND [Bin].[BinLocationID] = [PF].[BinLocationID]), 0) AS [SOHQty],
       [PWH].[CommittedQty] AS [QtyOrdered], [PWH].[CommittedQty] AS [PickQty]
       FROM [WMS_ProdWHPickFace] AS [PF] INNER JOIN [WMS_ProdWH] AS [PWH] ON [PWH].[ID] = [PF].[ProductWarehouseID] INNER JOIN [Product] ON [Product].[ID] = [PWH].[ProductID]
       WHERE [PF].[Active] = 1) AS [Face] WHERE [Face].[SOHQty] < [Face].[MinQuantity]) AS [Replenish] ', '')
GO

-- Finance: invoices, journals, GL
-- The company's own details, one row (clsCompanyInfo); OperCurrencyID is the operating currency
-- that journal posting books as currency 0.
CREATE TABLE [CompanyInfo] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [TradingName] nvarchar(255) NULL,
    [PostalAddressID] bigint NOT NULL DEFAULT 0,
    [PostalContact] nvarchar(255) NULL,
    [OperationAddressID] bigint NOT NULL DEFAULT 0,
    [OperationContact] nvarchar(255) NULL,
    [TelephoneNo] nvarchar(50) NULL,
    [FaxNo] nvarchar(50) NULL,
    [EmailAddress] nvarchar(255) NULL,
    [ABN] nvarchar(50) NULL,
    [WebAddress] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [GSTTypeID] bigint NOT NULL DEFAULT 0,
    [CompBranch] nvarchar(255) NULL,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [OperCurrencyID] bigint NOT NULL DEFAULT 0
)
GO

-- GL balances that journal posting moves (clsJournalPosting, clsGLMonthlyMovement,
-- clsGLYearlyMovement), and the budgets that the budget import sets (clsImport, clsGLBudget).
CREATE TABLE [FMS_GL_MonthlyMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [MTDMovementAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [EOYMovementAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [BudgetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [RevisedAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [Revised] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_GL_YearlyMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GLYearID] bigint NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [YTDMovementAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [EOYMovementAmount] decimal(18,6) NOT NULL DEFAULT 0
)
GO

-- Journal review statuses (eJournalReviewProcessStatus) and journal types (eJournalType), each
-- with its enum value as Code and NumField1, as the journal classes look them up; the posting
-- batch number series (clsAutoNumber.JournalPosting_BatchNo: NumField1 digits from NumField2,
-- over [FMS_JournalHeader].[BatchNo]); the messages journal posting shows.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '0', 'Cancelled', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '2', 'Approved', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '3', 'Posted', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '4', 'Imported', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '5', 'Corrected', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '6', 'Correcting', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '7', 'Correcting Posted', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '8', 'New Unidentified Document', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '9', 'New Identified Document', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '10', 'Preview', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_REVIEW_PROCESS_STATUS', '11', 'Manual Correction Passed', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '1', 'Debtors Invoices', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '2', 'Creditor Payments', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '3', 'Standing Journal', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '4', 'Reverse Journal', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '5', 'Cash Receipt', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '6', 'Debtors Journal', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '7', 'General Journal', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '8', 'Creditor Invoices', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '9', 'Creditors Journal', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '10', 'Year End', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '11', 'General Journal Reverse', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '12', 'Debtor Adjustment Note', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '13', 'Creditor Adjustment Note', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '14', 'Reconciliation Extra', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '15', 'Payroll Journal', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '16', 'Payroll Journal Reverse', 16)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '17', 'Prompt Payment', 17)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '18', 'Asset Depreciation', 18)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '19', 'Tax Journal', 19)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '20', 'Inventory', 20)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '21', 'Bank Reconciliation', 21)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '22', 'Manual BAS', 22)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '23', 'Cashbook Imports', 23)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '24', 'Cashbook Payments', 24)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_TYPE', '25', 'End Of Journal Review', 25)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4])
    VALUES ('AUTO_NUMBER', 'JOURNAL_POSTING_BATCHNO', 'Journal posting batch number', 8, 1, 'FMS_JournalHeader', 'BatchNo', '', '')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsJournalPosting_1', 'Journal %V1% does not balance (total %V2%) and was not posted.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsJournalPosting_2', 'Journal %V1%: there is no BAS period for %V2%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsJournalPosting_3', 'Journal %V1%, line %V2%: the GL account is not valid.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsJournalPosting_4', 'Journal %V1%, line %V2%: the GL location is not valid.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsJournalPosting_5', 'Journal %V1%, line %V2%: the amount has more than two decimals.')
GO

-- Debtor invoices and credit notes (clsInvoiceHeader) and their posting to the debtors ledger
-- (clsInvoiceUpdate): the debtor transaction, the debtor's monthly and yearly movements and the
-- BAS (tax report) details of the BAS period of the invoice date.
CREATE TABLE [FMS_InvoiceHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InvoiceNo] nvarchar(50) NULL,
    [InvoiceRunID] bigint NOT NULL DEFAULT 0,
    [Type_InvCred] bigint NOT NULL DEFAULT 0,
    [CreditNotesInvoiceID] bigint NOT NULL DEFAULT 0,
    [CustID] bigint NOT NULL DEFAULT 0,
    [CustCode] nvarchar(255) NULL,
    [CustName] nvarchar(255) NULL,
    [CustContact] nvarchar(255) NULL,
    [CustAddrID] bigint NOT NULL DEFAULT 0,
    [SenderID] bigint NOT NULL DEFAULT 0,
    [SenderAddrID] bigint NOT NULL DEFAULT 0,
    [SenderCode] nvarchar(255) NULL,
    [ReceiverID] bigint NOT NULL DEFAULT 0,
    [ReceiverAddrID] bigint NOT NULL DEFAULT 0,
    [ReceiverCode] nvarchar(255) NULL,
    [TotalAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalTax] decimal(18,6) NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalExtras] decimal(18,6) NOT NULL DEFAULT 0,
    [ConsolidateInv] int NOT NULL DEFAULT 0,
    [PrintingLayoutID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [DateField1] datetime NULL, [DateField2] datetime NULL, [DateField3] datetime NULL,
    [InvoiceUpdated] int NOT NULL DEFAULT 0,
    [InvoicePrintedFlag] int NOT NULL DEFAULT 0,
    [IsDistributed] int NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [TaxReported] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceMinimum] decimal(18,6) NOT NULL DEFAULT 0,
    [CancelledUserID] bigint NOT NULL DEFAULT 0,
    [CancelledDate] datetime NULL,
    [WasExported] int NOT NULL DEFAULT 0,
    [CancelReasonID] bigint NOT NULL DEFAULT 0,
    [ReplacementDetailID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [ExchangeRate] float NOT NULL DEFAULT 0,
    [ScheduledStartDate] datetime NULL,
    [IntervalID] bigint NOT NULL DEFAULT 0,
    [TemplateID] bigint NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL, [TextField2] nvarchar(255) NULL, [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL, [TextField5] nvarchar(255) NULL, [TextField6] nvarchar(255) NULL,
    [TextField7] nvarchar(255) NULL, [TextField8] nvarchar(255) NULL, [TextField9] nvarchar(255) NULL,
    [TextField10] nvarchar(255) NULL, [TextField11] nvarchar(255) NULL, [TextField12] nvarchar(255) NULL,
    [TextField13] nvarchar(255) NULL, [TextField14] nvarchar(255) NULL, [TextField15] nvarchar(255) NULL,
    [NumField1] float NOT NULL DEFAULT 0, [NumField2] float NOT NULL DEFAULT 0, [NumField3] float NOT NULL DEFAULT 0,
    [NumField4] float NOT NULL DEFAULT 0, [NumField5] float NOT NULL DEFAULT 0, [NumField6] float NOT NULL DEFAULT 0,
    [NumField7] float NOT NULL DEFAULT 0, [NumField8] float NOT NULL DEFAULT 0, [NumField9] float NOT NULL DEFAULT 0,
    [NumField10] float NOT NULL DEFAULT 0,
    [FlagField1] int NOT NULL DEFAULT 0, [FlagField2] int NOT NULL DEFAULT 0, [FlagField3] int NOT NULL DEFAULT 0,
    [GUID] nvarchar(50) NULL
)
GO

CREATE TABLE [FMS_DebtorTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TransactionTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentReferenceID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [OriginalDate] datetime NULL,
    [RecordDate] datetime NULL,
    [TransactionDate] datetime NULL,
    [TransactionAmount] float NOT NULL DEFAULT 0,
    [DueDate] datetime NULL,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [OriginalAmount] float NOT NULL DEFAULT 0,
    [OpeningBalanceAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [ClosingBalanceAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [PaymentTypeID] bigint NOT NULL DEFAULT 0,
    [PaymentReferenceID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID_FullyPaid_Allocated] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [AutoAllocation] int NOT NULL DEFAULT 0,
    [HideOnStatement] int NOT NULL DEFAULT 0,
    [ShownOnStatement] bigint NOT NULL DEFAULT 0,
    [IsReversed] int NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_DebtorMonthlyMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [MTDInvoices] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDCredits] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDSettlementDiscounts] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDReceipts] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDJournals] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDSales] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDAdjustments] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDWithholdingTax] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_DebtorYearlyMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [GLYearID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [YTDInvoices] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDCredits] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDSettlementDiscounts] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDReceipts] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDJournals] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDSales] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDAdjustments] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDWithholdingTax] decimal(18,6) NOT NULL DEFAULT 0,
    [CurrentBalance] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_BAS_Calendar] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PeriodStartDate] datetime NULL,
    [PeriodEndDate] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_BAS_Detail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BASPeriodID] bigint NOT NULL DEFAULT 0,
    [BASCategoryID] bigint NOT NULL DEFAULT 0,
    [DocTypeID] bigint NOT NULL DEFAULT 0,
    [DocID] bigint NOT NULL DEFAULT 0,
    [DocDate] datetime NULL,
    [RefCode] nvarchar(255) NULL,
    [RefName] nvarchar(255) NULL,
    [NetAmount] float NOT NULL DEFAULT 0,
    [GSTAmount] float NOT NULL DEFAULT 0,
    [GrossAmount] float NOT NULL DEFAULT 0
)
GO

-- The lists invoice posting reads, each with its enum value as Code and NumField1: invoice
-- statuses (eInvoiceStatus), invoice record types (eInvoiceRecordType), debtor transaction types
-- (eDebtorTransactionRecordType), document reference types (eDocumentReferenceType) and the GL and
-- BAS period statuses (eGL_Period_Status); the message of an invoice left in a closed period.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', '0', 'Entered', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', '1', 'Updated', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', '2', 'Distributed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', '3', 'Cancelled', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_STATUS', '4', 'Reserved', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', '1', 'Invoice', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', '2', 'Credit Note', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', '3', 'Quote', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', '4', 'Service Invoice', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', '5', 'Service Credit Note', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RECORD_TYPE', '6', 'Invoice Template', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '1', 'Invoice', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '2', 'Journal', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '3', 'Receipt', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '4', 'Credit', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '5', 'Settlement Discount', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '6', 'Debtor Journal', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '7', 'Initial Loading', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '8', 'Withholding Tax', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '9', 'Reverse Invoice Update', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '10', 'Reverse Credit Update', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '11', 'Adjustment', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '1', 'Debtor Invoice', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '2', 'Journal', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '3', 'Debtor Receipt', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '4', 'Credit', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '5', 'Unallocated Cash', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '6', 'Unallocated Discount', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '7', 'Creditor Payment', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '8', 'Creditor Invoice', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '9', 'Unallocated Payment', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '10', 'Creditor Adjustment Note', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '11', 'Creditor Journal', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '12', 'Debtor Journal', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '13', 'Debtor Initial Loading', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '14', 'Creditor Initial Loading', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '15', 'Reconciliation Extra', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '16', 'Prompt Payment', 16)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '17', 'Asset Depreciation', 17)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '18', 'Manual Entry', 18)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '19', 'Creditor Payment Auto EFT', 19)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '20', 'Debtor Unallocated Adjustment', 20)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '21', 'Creditor Unallocated Adjustment', 21)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '22', 'Sales Order', 22)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '23', 'Sales Order Transfer', 23)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '24', 'Purchase Order Received', 24)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '25', 'Purchase Order Transfer', 25)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '26', 'Stock Adjustment', 26)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '27', 'Stocktake', 27)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '28', 'Stock Movement', 28)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '29', 'Stock Revaluation', 29)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '30', 'Purchase Order Invoiced', 30)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '31', 'Bank Deposit', 31)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '32', 'Creditor', 32)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DOCUMENT_REF_TYPE', '33', 'Cash Journal', 33)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('GL_PERIOD_STATUS', '0', 'Future', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('GL_PERIOD_STATUS', '1', 'Open', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('GL_PERIOD_STATUS', '2', 'Closed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_PERIOD_STATUS', '0', 'Future', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_PERIOD_STATUS', '1', 'Open', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_PERIOD_STATUS', '2', 'Closed', 2)
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmInvoiceUpdate_PeriodClosed', 'Invoice %V1% was not updated: its GL period is closed for debtors invoicing.')
GO


-- Finance (the rest): invoice lines, sublines, distributions and runs, service credit lines;
-- creditors' GL accounts, communications, journals, payments, cheques, initial loads, invoice
-- containers and exports; debtor journals and web users; bank deposits and reconciliation; prompt
-- payments; GL budgets and mappings; BAS, withholding and Thai tax; assets; fleets; the debug log.
-- Types as the entity classes hold them (cls_<Table>), else as the code's SQL writes and reads them.
CREATE TABLE [AMS_Depreciation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssetID] bigint NOT NULL DEFAULT 0,
    [TranDate] datetime NULL,
    [DeprDate] datetime NULL,
    [GLYearID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [BookDepr] float NOT NULL DEFAULT 0,
    [BookOverride] int NOT NULL DEFAULT 0,
    [TaxDepr] float NOT NULL DEFAULT 0,
    [TaxOverride] int NOT NULL DEFAULT 0,
    [IsDistributed] int NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [AMS_Transaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AssetID] bigint NOT NULL DEFAULT 0,
    [TranDate] datetime NULL,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [LocationID] bigint NOT NULL DEFAULT 0,
    [DepartmentID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [PurchaseDate] datetime NULL,
    [PurchaseCost] float NOT NULL DEFAULT 0,
    [ResidualValue] float NOT NULL DEFAULT 0,
    [BookDeprMethodID] bigint NOT NULL DEFAULT 0,
    [BookDeprRate] float NOT NULL DEFAULT 0,
    [BookDeprStartDate] datetime NULL,
    [BookDeprEndDate] datetime NULL,
    [BookDeprInitial] float NOT NULL DEFAULT 0,
    [TaxDeprMethodID] bigint NOT NULL DEFAULT 0,
    [TaxDeprRate] float NOT NULL DEFAULT 0,
    [TaxDeprStartDate] datetime NULL,
    [TaxDeprEndDate] datetime NULL,
    [TaxDeprInitial] float NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [CreditorCommsDetails] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [ExportMailingTypeID] bigint NOT NULL DEFAULT 0,
    [DeliveryMethodID] bigint NOT NULL DEFAULT 0,
    [EmailTypeID] bigint NOT NULL DEFAULT 0,
    [AttachFileFormatTypeID] bigint NOT NULL DEFAULT 0,
    [TelephoneTypeID] bigint NOT NULL DEFAULT 0,
    [FaxTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [CreditorGLAccount] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DebugLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL DEFAULT 0,
    [LogWhen] datetime NULL,
    [Version] nvarchar(255) NULL,
    [FilePath] nvarchar(255) NULL,
    [LineNumber] int NOT NULL DEFAULT 0,
    [MemberName] nvarchar(255) NULL,
    [CallStack] nvarchar(max) NULL,
    [DebugMessage] nvarchar(max) NULL,
    [MachineName] nvarchar(255) NULL
)
GO

CREATE TABLE [FleetLink] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [FMS_BankDeposit] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DepositNo] nvarchar(255) NULL,
    [DepositDate] datetime NULL,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_BankReconciliation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FolioNo] nvarchar(255) NULL,
    [ReconciliationNo] nvarchar(255) NULL,
    [StatementNo] nvarchar(255) NULL,
    [StatementDate] datetime NULL,
    [OpeningBalance] float NOT NULL DEFAULT 0,
    [ClosingBalance] float NOT NULL DEFAULT 0,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreatedByUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUpdatedByUserID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [OpeningDate] datetime NULL,
    [BankDeposits] float NOT NULL DEFAULT 0,
    [BankWithdrawals] float NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_BankReconciliation_Detail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BankReconciliationID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [StatementDate] datetime NULL
)
GO

CREATE TABLE [FMS_BAS_ManualEntry] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BASPeriodID] bigint NOT NULL DEFAULT 0,
    [BASCategoryID] bigint NOT NULL DEFAULT 0,
    [DocTypeID] bigint NOT NULL DEFAULT 0,
    [DocNo] nvarchar(255) NULL,
    [DocDate] datetime NULL,
    [RefCode] nvarchar(255) NULL,
    [RefName] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [NetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [GSTAmount] float NOT NULL DEFAULT 0,
    [GSTFreeAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [GrossAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [CreatedByUserID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [FMS_CashReceiptsLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CashReceiptsHeaderID] bigint NOT NULL DEFAULT 0,
    [DocRefTypeID] bigint NOT NULL DEFAULT 0,
    [DocRefID] bigint NOT NULL DEFAULT 0,
    [AmountPaid] decimal(18,6) NOT NULL DEFAULT 0,
    [DiscountAllowed] decimal(18,6) NOT NULL DEFAULT 0,
    [Adjustments] decimal(18,6) NOT NULL DEFAULT 0,
    [WithholdingTaxAmount] float NOT NULL DEFAULT 0,
    [GUID] nvarchar(50) NULL
)
GO

CREATE TABLE [FMS_ChequeRegister] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ChequeNo] nvarchar(255) NULL,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [ChequeDate] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [StatusChangedBy] bigint NOT NULL DEFAULT 0,
    [WrittenBy] bigint NOT NULL DEFAULT 0,
    [WrittenTxnDate] datetime NULL,
    [CreatedDate] datetime NULL,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [ChequeRunID] bigint NOT NULL DEFAULT 0,
    [ChequeTypeID] bigint NOT NULL DEFAULT 0,
    [PromptPaymentID] bigint NOT NULL DEFAULT 0,
    [RemittanceNotPrint] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorInitialLoad] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Reference] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_CreditorInvoiceContainer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorInvoiceID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ContainerNo] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_CreditorInvoiceExportHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Export_Number] nvarchar(255) NULL,
    [Invoice_Type] int NOT NULL DEFAULT 0,
    [Export_TypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorInvoiceExportLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HeaderID] bigint NOT NULL DEFAULT 0,
    [CreditorInvID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorJournal] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JournalNo] nvarchar(255) NULL,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [JournalUpdated] int NOT NULL DEFAULT 0,
    [IsDistributed] int NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [Amount] float NOT NULL DEFAULT 0,
    [JournalDate] datetime NULL,
    [DueDate] datetime NULL,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [ExchangeRate] float NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_CreditorJournalDist] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorJournalID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [Amount] float NOT NULL DEFAULT 0,
    [ForeignAmount] float NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorMonthlyMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [MTDInvoices] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDCredits] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDPayments] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDJournals] decimal(18,6) NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [MTDAdjustments] decimal(18,6) NOT NULL DEFAULT 0,
    [MTDWithholdingTax] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorPayment_Bulk] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FolioNo] nvarchar(255) NULL,
    [PaymentNo] nvarchar(255) NULL,
    [PaymentDate] datetime NULL,
    [PaymentsDueUptoDate] datetime NULL,
    [CreditorGroupID] bigint NOT NULL DEFAULT 0,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [PaymentReference] nvarchar(255) NULL,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [DirectDebit_EFT_AccountID] bigint NOT NULL DEFAULT 0,
    [DirectDebit_Manual_AccountID] bigint NOT NULL DEFAULT 0,
    [Cheque_Auto_AccountID] bigint NOT NULL DEFAULT 0,
    [Cheque_Manual_AccountID] bigint NOT NULL DEFAULT 0,
    [CreditCard_AccountID] bigint NOT NULL DEFAULT 0,
    [Cash_AccountID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [ApprovedBy] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [ApprovedDate] datetime NULL,
    [InvoiceDate] datetime NULL
)
GO

CREATE TABLE [FMS_CreditorPaymentsHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [PaymentDate] datetime NULL,
    [PaymentNo] nvarchar(255) NULL,
    [PaymentReference] nvarchar(255) NULL,
    [TotalAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [PaymentMethodID] bigint NOT NULL DEFAULT 0,
    [BulkPaymentID] bigint NOT NULL DEFAULT 0,
    [ChequeID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorPaymentsLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PaymentReference] nvarchar(255) NULL,
    [AmountPaid] decimal(18,6) NOT NULL DEFAULT 0,
    [CreditorPaymentsHeaderID] bigint NOT NULL DEFAULT 0,
    [DocRefTypeID] bigint NOT NULL DEFAULT 0,
    [DocRefID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_CreditorYearlyMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CreditorID] bigint NOT NULL DEFAULT 0,
    [GLYearID] bigint NOT NULL DEFAULT 0,
    [YTDInvoices] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDCredits] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDReceipts] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDJournals] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDWithholdingTax] decimal(18,6) NOT NULL DEFAULT 0,
    [YTDAdjustments] decimal(18,6) NOT NULL DEFAULT 0,
    [CurrentBalance] decimal(18,6) NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_DebtorJournal] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JournalNo] nvarchar(255) NULL,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [JournalUpdated] bigint NOT NULL DEFAULT 0,
    [IsDistributed] int NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [Amount] float NOT NULL DEFAULT 0,
    [JournalDate] datetime NULL,
    [DueDate] datetime NULL,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [ExchangeRate] float NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [GUID] nvarchar(50) NULL
)
GO

CREATE TABLE [FMS_DebtorJournalDist] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorJournalID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [Amount] float NOT NULL DEFAULT 0,
    [ForeignAmount] float NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_GL_Budget] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GLYearID] bigint NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [BudgetAmount] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_GL_MappingHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GLMappingTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_GL_MappingLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Extrend_GL_Acct] nvarchar(255) NULL,
    [Extrend_GL_Loc] nvarchar(255) NULL,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_MappingHeaderID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_InvoiceDistribution] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InvoiceHeaderID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [Amount] float NOT NULL DEFAULT 0,
    [ForeignAmount] float NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_InvoiceLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InvoiceHeaderID] bigint NOT NULL DEFAULT 0,
    [Amount] float NOT NULL DEFAULT 0,
    [DateField1] datetime NULL,
    [DateField2] datetime NULL,
    [FlagField1] int NOT NULL DEFAULT 0,
    [FlagField2] int NOT NULL DEFAULT 0,
    [FlagField3] int NOT NULL DEFAULT 0,
    [LineID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [NumField1] bigint NOT NULL DEFAULT 0,
    [NumField10] float NOT NULL DEFAULT 0,
    [NumField2] float NOT NULL DEFAULT 0,
    [NumField3] float NOT NULL DEFAULT 0,
    [NumField4] float NOT NULL DEFAULT 0,
    [NumField5] float NOT NULL DEFAULT 0,
    [NumField6] float NOT NULL DEFAULT 0,
    [NumField7] float NOT NULL DEFAULT 0,
    [NumField8] float NOT NULL DEFAULT 0,
    [NumField9] float NOT NULL DEFAULT 0,
    [Qty] float NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL,
    [TextField10] nvarchar(255) NULL,
    [TextField11] nvarchar(255) NULL,
    [TextField12] nvarchar(255) NULL,
    [TextField13] nvarchar(255) NULL,
    [TextField14] nvarchar(255) NULL,
    [TextField15] nvarchar(255) NULL,
    [TextField2] nvarchar(255) NULL,
    [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL,
    [TextField5] nvarchar(255) NULL,
    [TextField6] nvarchar(255) NULL,
    [TextField7] nvarchar(255) NULL,
    [TextField8] nvarchar(255) NULL,
    [TextField9] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_InvoiceRun] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RunNo] nvarchar(255) NULL,
    [RunTypeID] bigint NOT NULL DEFAULT 0,
    [RunDate] datetime NULL,
    [FromDate] datetime NULL,
    [UpToDate] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [Invoiced] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_InvoiceSublines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InvoiceLineID] bigint NOT NULL DEFAULT 0,
    [LineID] bigint NOT NULL DEFAULT 0,
    [TextField1] nvarchar(255) NULL,
    [TextField2] nvarchar(255) NULL,
    [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL,
    [TextField5] nvarchar(255) NULL,
    [NumField1] float NOT NULL DEFAULT 0,
    [NumField2] float NOT NULL DEFAULT 0,
    [NumField3] float NOT NULL DEFAULT 0,
    [NumField4] float NOT NULL DEFAULT 0,
    [NumField5] float NOT NULL DEFAULT 0,
    [NumField6] float NOT NULL DEFAULT 0,
    [NumField7] float NOT NULL DEFAULT 0,
    [DocumentLineID] bigint NOT NULL DEFAULT 0,
    [NumField10] float NOT NULL DEFAULT 0,
    [NumField8] float NOT NULL DEFAULT 0,
    [NumField9] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_PromptPayment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AddressID] bigint NOT NULL DEFAULT 0,
    [Amount] float NOT NULL DEFAULT 0,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [ChequeID] bigint NOT NULL DEFAULT 0,
    [CompBranch] nvarchar(255) NULL,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [PayeeName] nvarchar(255) NULL,
    [PaymentDate] datetime NULL,
    [PaymentMethodID] bigint NOT NULL DEFAULT 0,
    [PaymentNo] nvarchar(255) NULL,
    [PaymentRef] nvarchar(255) NULL,
    [TaxID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_PromptPaymentDist] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PromptPaymentID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [Amount] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_PromptPaymentLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Reference] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Amount] float NOT NULL DEFAULT 0,
    [PromptPaymentID] bigint NOT NULL DEFAULT 0,
    [InvoiceDate] datetime NULL,
    [GSTAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [BASCategoryID] bigint NOT NULL DEFAULT 0,
    [CategoryID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_ReconciliationExtra] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [TranDate] datetime NULL,
    [ReconciliatedFlag] int NOT NULL DEFAULT 0,
    [GLAccountID] bigint NOT NULL DEFAULT 0,
    [GLLocationID] bigint NOT NULL DEFAULT 0,
    [Amount] float NOT NULL DEFAULT 0,
    [TaxAmount] float NOT NULL DEFAULT 0,
    [TaxRate] float NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [DocNumber] nvarchar(255) NULL,
    [RefCode] nvarchar(255) NULL,
    [RefName] nvarchar(255) NULL,
    [ABN] nvarchar(255) NULL,
    [CompBranch] nvarchar(255) NULL,
    [BAS_CategoryID] bigint NOT NULL DEFAULT 0,
    [BasGSTFreeAmount] float NOT NULL DEFAULT 0,
    [BankReconciliationID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_ReplacementDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [OrigInvoiceID] bigint NOT NULL DEFAULT 0,
    [OrigUpdated] int NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [ReplacementDate] datetime NULL
)
GO

CREATE TABLE [FMS_WithholdingTax] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RefType] int NOT NULL DEFAULT 0,
    [RefID] bigint NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [TaxRate] float NOT NULL DEFAULT 0,
    [WTAmount] float NOT NULL DEFAULT 0,
    [PaymentAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_WithholdingTaxForm] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompBranch] nvarchar(255) NULL,
    [PNDTypeID] bigint NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [WTFormNumber] nvarchar(255) NULL,
    [RefType] int NOT NULL DEFAULT 0,
    [RefID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ThaiTax_Detail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [TaxCategory] int NOT NULL DEFAULT 0,
    [TaxCodeID] bigint NOT NULL DEFAULT 0,
    [GrossAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [NetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxAmount] float NOT NULL DEFAULT 0,
    [Percentage] float NOT NULL DEFAULT 0,
    [DocTypeID] bigint NOT NULL DEFAULT 0,
    [DocID] bigint NOT NULL DEFAULT 0,
    [DocDate] datetime NULL,
    [RefID] bigint NOT NULL DEFAULT 0,
    [RefCode] nvarchar(255) NULL,
    [RefName] nvarchar(255) NULL,
    [TaxIDCode] nvarchar(255) NULL,
    [CompBranch] nvarchar(255) NULL,
    [TxnDate] datetime NULL,
    [Claimable] int NOT NULL DEFAULT 0,
    [Individual] int NOT NULL DEFAULT 0,
    [Overseas] int NOT NULL DEFAULT 0,
    [PNDType] int NOT NULL DEFAULT 0,
    [Status] int NOT NULL DEFAULT 0,
    [ReplDetailID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [ThaiTax_ManualEntry] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManualTaxNo] nvarchar(255) NULL,
    [GLPeriodID] bigint NOT NULL DEFAULT 0,
    [TaxCategory] int NOT NULL DEFAULT 0,
    [TaxCodeID] bigint NOT NULL DEFAULT 0,
    [GrossAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [NetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxAmount] float NOT NULL DEFAULT 0,
    [Percentage] float NOT NULL DEFAULT 0,
    [TaxFreeAmount] float NOT NULL DEFAULT 0,
    [TaxFreeCodeID] bigint NOT NULL DEFAULT 0,
    [DocTypeID] bigint NOT NULL DEFAULT 0,
    [DocNo] nvarchar(255) NULL,
    [DocDate] datetime NULL,
    [RefCode] nvarchar(255) NULL,
    [RefName] nvarchar(255) NULL,
    [TaxIDCode] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [WebUserDebtor] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [IsDefault] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_ServiceCreditLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LineTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeTypeID] bigint NOT NULL DEFAULT 0,
    [ServiceCreditID] bigint NOT NULL DEFAULT 0
)
GO


-- Finance seed: the number series of invoices, credit notes, invoice runs, creditor invoices and
-- adjustment notes, debtor and creditor journals, cash receipts, bank deposits, bulk creditor
-- payments and bank reconciliations (clsCommonFunctions.GenerateNumber: NumField1 the length,
-- NumField2 the first number, TextField1/TextField2 the table and column, TextField3 the prefix).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'INVOICE', 'Invoice number', 8, 1, 'FMS_InvoiceHeader', 'InvoiceNo', '', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CREDIT_NOTES', 'Credit note number', 8, 1, 'FMS_InvoiceHeader', 'InvoiceNo', 'CN', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'INVOICE_RUN', 'Invoice run number', 6, 1, 'FMS_InvoiceRun', 'RunNo', 'IR', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CREDITOR_INVOICE', 'Creditor invoice number', 8, 1, 'FMS_CreditorInvoice', 'InvoiceNo', 'CI', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CREDITOR_ADJUSTMENT', 'Creditor adjustment note number', 8, 1, 'FMS_CreditorInvoice', 'InvoiceNo', 'CA', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'DEBTOR_JOURNAL', 'Debtor journal number', 8, 1, 'FMS_DebtorJournal', 'JournalNo', 'DJ', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CREDITOR_JOURNAL', 'Creditor journal number', 8, 1, 'FMS_CreditorJournal', 'JournalNo', 'CJ', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CASH_RECEIPT', 'Cash receipt number', 8, 1, 'FMS_CashReceiptsHeader', 'ReceiptNo', 'CR', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'PRE_CASH_RECEIPT', 'Pre-cash receipt folio number', 8, 1, 'FMS_CashReceiptsHeader', 'FolioNo', 'PCR', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'BANK_DEPOSIT', 'Bank deposit number', 8, 1, 'FMS_BankDeposit', 'DepositNo', 'BD', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'CREDITOR_PAYMENT_BULK', 'Bulk creditor payment number', 8, 1, 'FMS_CreditorPayment_Bulk', 'PaymentNo', 'CP', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'PRE_CREDITOR_PAYMENT_BULK', 'Pre-payment folio number of bulk creditor payments', 8, 1, 'FMS_CreditorPayment_Bulk', 'FolioNo', 'PCP', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3], [TextField4]) VALUES ('AUTO_NUMBER', 'BANK_RECONCILIATION', 'Bank reconciliation number', 8, 1, 'FMS_BankReconciliation', 'ReconciliationNo', 'BR', '')
GO

-- The lists the finance classes read, each with its enum value as Code and NumField1: invoice run
-- types (eInvoiceRunType), journal statuses (eJournalStatus), creditor transaction types
-- (eCreditorTransactionRecordType), the debtor transaction type of a reversed debtor journal,
-- bank reconciliation statuses (eBankReconciliationStatus), reconciliation extra statuses and types
-- (eReconciliationExtraStatus, eReconciliationExtraType), and the record lock type of debtor
-- journals (eRecordLockType.DebtorJournal).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '1', 'Consignment', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '2', 'Manual Invoice', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '3', 'Manual Credit Notes', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '4', 'All Invoices', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '5', 'WMS Invoice', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '6', 'IMS Invoice', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '7', 'Sales Order', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '8', 'Manual Quote', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '9', 'Manual Service Invoice', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '10', 'Purchase Credit', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '11', 'Manual Service Credit Note', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '12', 'Manual Template', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '13', 'Interim TMS Pre-Invoice', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '14', 'WMS Deliveries', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '15', 'EPOD', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '16', 'Meridian', 16)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '17', 'Standard Invoice', 17)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '18', 'Sales Order Confirmation', 18)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '19', 'Box Client WMS', 19)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('INVOICE_RUN_TYPE', '20', 'Accrual', 20)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', '0', 'Entered', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', '1', 'Cancelled', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', '2', 'Updated', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('JOURNAL_STATUS', '3', 'Distributed', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '1', 'Invoice', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '2', 'Journal', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '3', 'Payment', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '4', 'Credit', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '5', 'Creditor Journal', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '6', 'Initial Loading', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '7', 'Service Invoice', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '8', 'Withholding Tax', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '9', 'Reverse Invoice', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '10', 'Reverse Credit', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '11', 'Adjustments', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '12', 'Service Adjustment', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('CREDITOR_TXN_RECORD_TYPE', '13', 'Reverse Creditor Journal', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('DEBTOR_TXN_RECORD_TYPE', '12', 'Reverse Debtor Journal', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BANK_RECONCILIATION_STATUS', '-1', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BANK_RECONCILIATION_STATUS', '0', 'Entered', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BANK_RECONCILIATION_STATUS', '1', 'Closed', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BANK_RECONCILIATION_STATUS', '2', 'Balanced', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BANK_RECONCILIATION_STATUS', '3', 'Unbalanced', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECONCILIATION_EXTRA_STATUS', '1', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECONCILIATION_EXTRA_STATUS', '2', 'Distributed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECONCILIATION_EXTRA_STATUS', '3', 'Cancelled', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECONCILIATION_EXTRA_TYPE', '1', 'Income', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECONCILIATION_EXTRA_TYPE', '2', 'Expense', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('RECORD_LOCK_TYPE', '31', 'Debtor Journal', 31)
-- The BAS (tax report) categories, the labels of eBASCategories as Code (NumField1 1 where the
-- amounts carry GST, as journal posting reads it), and the BAS document types (eBasDocumentType).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G01', 'Total sales', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G02', 'Export sales', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G03', 'Other GST-free sales', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G04', 'Input taxed sales', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G07', 'Adjustments', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G10', 'Capital purchases', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G11', 'Non-capital purchases', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G13', 'Purchases for making input taxed sales', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G14', 'Purchases without GST in the price', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G15', 'Estimated purchases for private use or not income tax deductible', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'G18', 'Adjustments', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'W01', 'Total salary, wages and other payments', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'W02', 'Amount withheld from payments shown at W1', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'W03', 'Amount withheld from investment distributions where no TFN is quoted', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', 'W04', 'Amount withheld from payments where no ABN is quoted', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '01C', 'Wine equalisation tax payable', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '01D', 'Wine equalisation tax refundable', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '01E', 'Luxury car tax payable', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '01F', 'Luxury car tax refundable', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '01G', 'Credit from PAYG income tax instalment variation', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '05A', 'PAYG income tax instalment', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '05B', 'Credit from PAYG income tax instalment variation', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '06A', 'FBT instalment', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '06B', 'Credit from FBT instalment variation', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '007', 'Deferred company or fund instalment', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '07C', 'Fuel tax credit over claim', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_CATEGORY', '07D', 'Fuel tax credit', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '0', 'Manual BAS', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '1', 'Debtor Invoice', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '2', 'Creditor Invoice', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '3', 'Debtor Adjustment Note', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '4', 'Creditor Adjustment Note', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '5', 'Bank Reconciliation Extra Item', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BAS_DOCUMENT_TYPE', '6', 'Prompt Payment', 6)
-- The messages the finance paths show.
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorInvoiceUpdate_BASNotSetUp', 'Creditor invoices cannot be updated: the BAS document types and the BAS categories G14 and G18 are not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsTax_1', 'The default tax %V1% is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorInvoiceUpdate_PeriodClosed', 'Creditor invoice %V1% was not updated: its date is in no GL period open to creditor invoices.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsCreditorInvoice_1', 'The invoice was changed by another user; it was not cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TradeCreditorAccount_1', 'The trade creditors GL location is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TradeCreditorAccount_2', 'The trade creditors GL account is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TradeDebtorAccount_1', 'The trade debtors GL location is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('TradeDebtorAccount_2', 'The trade debtors GL account is not set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsInvoice_1', 'Fuel levy is calculated, but no fuel levy charge is set up.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsInvoice_2', 'A guarantor debtor cannot be invoiced a fuel levy; the invoice run was not made.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelInvoice_1', 'The invoice cannot be cancelled: credit note %V1% was raised against it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmInvoiceListing_27', 'The invoice was changed by another user; it was not cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmDebtorJournalUpdate_4', 'Debtor journal %V1% was not updated: its date is in no GL period open to debtors.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmDebtorJournalReverse_4', 'Debtor journal %V1% was not reversed: its date is in no GL period open to debtors.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalUpdate_1', 'Debtor journal %V1% is dated %V2%, before its invoice''s date %V3%; it was not updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalUpdate_2', 'Debtor journal %V1% is for another debtor than its invoice; it was not updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalUpdate_3', 'The invoice of debtor journal %V1% is not updated yet; the journal was not updated.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalReverse_1', 'Debtor journal %V1% is dated %V2%, before its invoice''s date %V3%; it was not reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalReverse_2', 'Debtor journal %V1% is for another debtor than its invoice; it was not reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalReverse_3', 'The invoice of debtor journal %V1% is not updated; the journal was not reversed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalReverse_4', 'Debtor journal %V1% was not reversed: %V2% of its %V3% is still outstanding.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsDebtorJournalReverse_5', 'Debtor journal %V1% was not reversed: its transaction was not found (outstanding %V2%, journal %V3%).')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('stdRecordsLocked', 'These records are locked: %V1%')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelJournal_1', 'Only a journal with the status %V1% can be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelJournal_2', 'A journal of the type %V1% cannot be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelJournal_3', 'The journal has reconciled lines; undo their reconciliation before cancelling it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelJournal_4', 'Only a new identified document or a preview journal can be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelJournal_5', 'Journal %V1% has reconciled lines and cannot be cancelled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelPreviewJournal_1', 'The preview journal has no folio number and cannot be cancelled alone.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('CancelPreviewJournal_2', 'The journal was not found.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('GLPeriod_Generic_3', 'The GL period is closed.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsImport_1', 'The budget file spans more than one GL year; import one year at a time.')
GO

-- Manufacturing: BOM, jobs, batch cards

CREATE TABLE [MFG_BOM] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Version] int NOT NULL DEFAULT 0,
    [DefaultEntry] int NOT NULL DEFAULT 0,
    [Drawing] nvarchar(255) NULL,
    [DrawingReference] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [YearText] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [VALLATRO_FormulaLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [TopLevel] bigint NOT NULL DEFAULT 0,
    [SortingPosition] int NOT NULL DEFAULT 0,
    [MixHeading] int NOT NULL DEFAULT 0,
    [MixName] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] decimal(18,6) NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Level] int NOT NULL DEFAULT 0,
    [OtherFormulaID] bigint NOT NULL DEFAULT 0,
    [IsPackaging] int NOT NULL DEFAULT 0,
    [IsPrePack] int NOT NULL DEFAULT 0,
    [ParentProductID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardCompletion] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [ShiftID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [EstimatedQty] float NOT NULL DEFAULT 0,
    [ActualQty] float NOT NULL DEFAULT 0,
    [ProductCost] float NOT NULL DEFAULT 0,
    [CompletionDate] datetime NULL,
    [IsReversed] int NOT NULL DEFAULT 0,
    [ReverseCompletionID] bigint NOT NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [PackageNumberID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [PackageDetailImportID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardMaterial] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [UOMID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [LineType] int NOT NULL DEFAULT 0,
    [SOHQuantity] float NOT NULL DEFAULT 0,
    [ProductCost] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_ProductionLineYear] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductionLineID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [NoOfPeriods] bigint NOT NULL DEFAULT 0,
    [ParentYearID] bigint NOT NULL DEFAULT 0,
    [RevisionNumber] int NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [MFG_ProductionLineCalendar] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductionLineYearID] bigint NOT NULL DEFAULT 0,
    [PeriodCode] nvarchar(255) NULL,
    [PeriodName] nvarchar(255) NULL,
    [PeriodShortName] nvarchar(255) NULL,
    [PeriodStartDate] datetime NULL,
    [PeriodEndDate] datetime NULL,
    [PeriodStatusID] bigint NOT NULL DEFAULT 0,
    [DefaultDailyQty] decimal(18,6) NOT NULL DEFAULT 0,
    [DefaultDailyStages] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_ProductionLineDay] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductionLineYearID] bigint NOT NULL DEFAULT 0,
    [DayDate] datetime NULL,
    [UnAvailableStatusID] bigint NOT NULL DEFAULT 0,
    [DefaultDailyQty] float NOT NULL DEFAULT 0,
    [DefaultDailyStages] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [MFG_ProductionLineCycle] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductLineID] bigint NOT NULL DEFAULT 0,
    [Revision] int NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [MFG_ProductionLineCycleLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductLineCycleID] bigint NOT NULL DEFAULT 0,
    [ProductionLineID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [Position] int NOT NULL DEFAULT 0,
    [Qty] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_ProductionLineCycleVariant] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductLineCycleLineID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [BOMID] bigint NOT NULL DEFAULT 0,
    [Position] int NOT NULL DEFAULT 0,
    [Qty] float NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_ProductionSchedule] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScheduleDate] datetime NULL,
    [VIN] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [BOMID] bigint NOT NULL DEFAULT 0,
    [RunNumber] nvarchar(255) NULL,
    [OnLineDate] datetime NULL,
    [OffLineDate] datetime NULL,
    [OnLineSequence] int NOT NULL DEFAULT 0,
    [AssemblyOrder] int NOT NULL DEFAULT 0,
    [ProductionLineID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [SalesOrderID] bigint NOT NULL DEFAULT 0,
    [IsRecalculateDates] int NOT NULL DEFAULT 0,
    [IsCancelled] int NOT NULL DEFAULT 0,
    [ProductionLineCycleVariantID] bigint NOT NULL DEFAULT 0
)
GO

-- The product's cost in force on @Date: its latest [ProductCost] row effective by then, else 0.
CREATE FUNCTION [dbo].[GetProductCost] (@ProductID bigint, @Date datetime)
RETURNS float
AS
BEGIN
    RETURN ISNULL((SELECT TOP 1 [CostPrice] FROM [ProductCost] WHERE [ProductID] = @ProductID AND [EffectiveDate] <= @Date ORDER BY [EffectiveDate] DESC, [ID] DESC), 0)
END
GO


-- The statuses of a batch card (NumField1 = eBatchCardStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'CANCELLED', 'Cancelled', -1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'ENTERED', 'Entered', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'COMPLETED', 'Completed', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'IN_PROGRESS', 'In progress', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'FORECAST', 'Forecast', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'PROPOSED', 'Proposed', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'FORECAST_PROPOSED', 'Forecast proposed', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'FORCED', 'Forced', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'HOLD', 'Hold', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'SCHEDULE', 'Schedule', 12)
GO

-- Manufacturing (the rest): job operations, completions, time cards and external movements;
-- routings and standard comments; chassis and floor plans; QA properties and questions; formula
-- containers, costs and history; batch plans and batch card staff; employees' other languages;
-- the exceptions of job status imports.
CREATE TABLE [Employee_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [EmployeeNo] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [ManifestLineImportExceptions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManifestLineID] bigint NOT NULL DEFAULT 0,
    [RawDataLine] nvarchar(max) NULL,
    [ErrorMessage] nvarchar(max) NULL,
    [FileName] nvarchar(255) NULL,
    [LogWhen] datetime NULL,
    [ManifestLineImportExceptionTypeID] bigint NOT NULL DEFAULT 0,
    [IsExceptionCleared] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_Chassis] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [JobID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [SalesOrderLineID] bigint NOT NULL DEFAULT 0,
    [PlyColourID] bigint NOT NULL DEFAULT 0,
    [CushionColourID] bigint NOT NULL DEFAULT 0,
    [Awning] int NOT NULL DEFAULT 0,
    [ChassisTypeID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdatedDate] datetime NULL
)
GO

CREATE TABLE [MFG_FloorPlan] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [SecondDescription] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0,
    [LastUpdatedDate] datetime NULL
)
GO

CREATE TABLE [MFG_JobCompleteLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompleteDate] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [SerialBatch] nvarchar(255) NULL,
    [UseByDate] datetime NULL,
    [BinLocationID] bigint NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [JobID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_JobExtMovement] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NOT NULL DEFAULT 0,
    [OperationID] bigint NOT NULL DEFAULT 0,
    [ReadyQty] float NOT NULL DEFAULT 0,
    [OffsiteQty] float NOT NULL DEFAULT 0,
    [ProcessedQty] float NOT NULL DEFAULT 0,
    [SurplusQty] float NOT NULL DEFAULT 0,
    [DateRequired] datetime NULL
)
GO

CREATE TABLE [MFG_JobOperation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OperationNo] int NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [OperationDesc] nvarchar(255) NULL,
    [SetupHours] float NOT NULL DEFAULT 0,
    [FabricationHours] float NOT NULL DEFAULT 0,
    [ActualSetupHours] float NOT NULL DEFAULT 0,
    [ActualFabHours] float NOT NULL DEFAULT 0,
    [JobID] bigint NOT NULL DEFAULT 0,
    [BOMNodeID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NULL,
    [RoutingOpID] bigint NOT NULL DEFAULT 0,
    [ProcessUnitCost] float NOT NULL DEFAULT 0,
    [ProcessTotalCost] float NOT NULL DEFAULT 0,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [ActualHours] decimal(18,6) NOT NULL DEFAULT 0,
    [OperationStatusID] bigint NOT NULL DEFAULT 0,
    [BlockText] nvarchar(max) NULL,
    [OriginalProductID] bigint NOT NULL DEFAULT 0,
    [WastagePercentApplied] decimal(18,6) NOT NULL DEFAULT 0,
    [MoveTo] nvarchar(255) NULL,
    [DrawingReference] nvarchar(255) NULL
)
GO

CREATE TABLE [MFG_RoutingDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BOMID] bigint NOT NULL DEFAULT 0,
    [IssueNo] int NOT NULL DEFAULT 0,
    [DefaultEntry] int NOT NULL DEFAULT 0,
    [BatchSize] decimal(18,6) NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [FGWarehouseID] bigint NOT NULL DEFAULT 0,
    [BudgetHours] decimal(18,6) NOT NULL DEFAULT 0,
    [BudgetAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [DebitMaterial] int NOT NULL DEFAULT 0,
    [CreditFinishedGoods] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [MFG_RoutingOperation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [OperationNo] int NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [OperationDesc] nvarchar(255) NULL,
    [SetupHours] decimal(18,6) NOT NULL DEFAULT 0,
    [FabricationHours] decimal(18,6) NOT NULL DEFAULT 0,
    [RoutingDetailID] bigint NOT NULL DEFAULT 0,
    [BOMNodeID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Quantity] float NOT NULL DEFAULT 0,
    [ProductDesc] nvarchar(255) NULL,
    [ProcessUnitCost] float NOT NULL DEFAULT 0,
    [ProcessTotalCost] float NOT NULL DEFAULT 0,
    [DrawingReference] nvarchar(255) NULL,
    [UnitLength] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [UnitCount] decimal(18,6) NOT NULL DEFAULT 0,
    [OperationTypeID] bigint NOT NULL DEFAULT 0,
    [CommentID] bigint NOT NULL DEFAULT 0,
    [BlockText] nvarchar(max) NULL,
    [MoveTo] nvarchar(255) NULL
)
GO

CREATE TABLE [MFG_StdComment] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [BlockText] nvarchar(max) NULL
)
GO

CREATE TABLE [MFG_StdComment_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StdCommentID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_TimeCard] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [JobID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [TimeCardDate] datetime NULL,
    [NormalHours] float NOT NULL DEFAULT 0,
    [TimeHalfHours] float NOT NULL DEFAULT 0,
    [DoubleHours] float NOT NULL DEFAULT 0,
    [UpdatedFlag] int NOT NULL DEFAULT 0,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [ShiftID] bigint NOT NULL DEFAULT 0,
    [WorkedFullShiftFlag] int NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MFG_WorkCentreBins] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BinLocationFromID] bigint NOT NULL DEFAULT 0,
    [BinLocationToID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [Ranking] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [QA_MasterProperties] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SectionPID] bigint NOT NULL DEFAULT 0,
    [CategoryPID] bigint NOT NULL DEFAULT 0,
    [SectionText] nvarchar(255) NULL,
    [CategoryText] nvarchar(255) NULL,
    [Property] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [ValueTypePID] bigint NOT NULL DEFAULT 0,
    [ExampleTextValue] nvarchar(255) NULL,
    [ValueRequiredFlag] int NOT NULL DEFAULT 0,
    [DisplayOrder] float NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [ShortDesc] nvarchar(255) NULL,
    [UnitTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [QA_PropertySet] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL
)
GO

CREATE TABLE [QA_PropertySetLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PropertySetID] bigint NOT NULL DEFAULT 0,
    [LineNo] int NOT NULL DEFAULT 0,
    [MasterPropertyID] bigint NOT NULL DEFAULT 0,
    [DisplayOrder] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [QA_PropertyValue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [Serial_Batch] nvarchar(255) NULL,
    [MfgDate] datetime NULL,
    [UseByDate] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [QA_PropertyValueLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PropertyValueID] bigint NOT NULL DEFAULT 0,
    [MasterPropertyID] bigint NOT NULL DEFAULT 0,
    [LineNo] int NOT NULL DEFAULT 0,
    [ValueText] nvarchar(255) NULL,
    [ValueNumber] float NOT NULL DEFAULT 0,
    [ValueNotes] nvarchar(max) NULL
)
GO

CREATE TABLE [QA_Question] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [Question] nvarchar(255) NULL,
    [AnswerType] int NOT NULL DEFAULT 0,
    [ExpectedAnswerFrom] float NOT NULL DEFAULT 0,
    [ExpectedAnswerTo] float NOT NULL DEFAULT 0,
    [AnswerRequiredFlag] int NOT NULL DEFAULT 0,
    [SpawnCorrectQuestionID] bigint NOT NULL DEFAULT 0,
    [SpawnIncorrectQuestionID] bigint NOT NULL DEFAULT 0,
    [IncorrectPrompt] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [DataFieldLinkID] bigint NOT NULL DEFAULT 0,
    [IncorrectAnswerGradeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [QA_QuestionSetLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QuestionSetID] bigint NOT NULL DEFAULT 0,
    [LineNo] int NOT NULL DEFAULT 0,
    [QuestionID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_BatchCardStaffEmployee] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [EndDateTime] datetime NULL,
    [StartDateTime] datetime NULL,
    [WorkCentreID] bigint NOT NULL DEFAULT 0,
    [ShiftID] bigint NOT NULL DEFAULT 0,
    [ShiftStartDate] datetime NULL
)
GO

CREATE TABLE [VALLATRO_BatchPlanHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TopMostMasterBatchID] bigint NOT NULL DEFAULT 0,
    [MasterBatchID] bigint NOT NULL DEFAULT 0,
    [BatchCardID] bigint NOT NULL DEFAULT 0,
    [UsingStartDate] datetime NULL,
    [UsingDueDate] datetime NULL,
    [UsingStartASAP] bigint NOT NULL DEFAULT 0,
    [UsingHaveReadyBy] bigint NOT NULL DEFAULT 0,
    [DateScheduleRun] datetime NULL,
    [ScheduledByUserID] bigint NOT NULL DEFAULT 0,
    [DateScheduleUpdated] datetime NULL,
    [UpdatedByUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_Container] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [Type] nvarchar(255) NULL,
    [Capacity] decimal(18,6) NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [KiloCapacityFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_FormulaContainer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [ContainerID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_FormulaCost] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FormulaID] bigint NOT NULL DEFAULT 0,
    [CostID] bigint NOT NULL DEFAULT 0,
    [CostValue] float NOT NULL DEFAULT 0,
    [ParentProductID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [VALLATRO_FormulaHistory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LogWhen] datetime NULL,
    [Action] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [FormulaID] bigint NOT NULL DEFAULT 0
)
GO


-- Manufacturing seed: the number series of jobs (the common document number, recorded in
-- [CommonNumber]) and sub-jobs, of the production schedule's VINs (the VIN_PREFIX in force gives
-- the prefix and first number) and run numbers, and of master batches (clsCommonFunctions.
-- GenerateNumber: NumField1 the length, NumField2 the first number, TextField1/TextField2 the table
-- and column, TextField3 the prefix).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'COMMON_NUMBER', 'Common document number', 4, 1, 'CommonNumber', 'DocNumber', 'J')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'MFG_JOB_SUB', 'Sub-job number (after the parent job''s number and level)', 2, 1, 'MFG_Job', 'JobNumber', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'VIN_NUMBER', 'VIN', 6, 1, 'MFG_ProductionSchedule', 'VIN', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'MFG_RUN_NUMBER', 'Production run number', 6, 1, 'MFG_ProductionSchedule', 'RunNumber', '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'MASTER_BATCH', 'Master batch number', 6, 1, 'VALLATRO_MasterBatch', 'BatchNumber', 'M')
-- The batch card statuses the code names that the list above lacks (NumField1 = eBatchCardStatus).
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'NOT_SET', 'Not set', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'UPDATED', 'Updated', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'PENDING', 'Pending', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'SCHEDULED', 'Scheduled', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'CLOSED', 'Closed', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'CONFIRMED', 'Confirmed', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('BATCH_CARD_STATUS', 'RELEASED', 'Released for use', 15)
-- The messages of the manufacturing classes (Handler.MLMsg_Handler; %V1%, %V2% are the values the call passes).
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductionScheduleCreation_1', 'Production line %V1% has no calendar days from %V2%: set up its production year and days first.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductionScheduleCreation_2', 'Production line %V1% has no active cycle with variants to schedule.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductionScheduleCreation_3', 'Production line %V1% has no default daily stages: set them in its calendar.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductionScheduleCreation_4', 'The calendar ran out before every variant of the cycle was scheduled: nothing was scheduled.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmProductionScheduleCreation_5', 'There is no VIN prefix in force on %V1%.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFG_PRoductionSchedule_1', 'The calendar ends before a unit can come off line (last day %V1%): add days to the calendar.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBOM_2', 'The product has other active bills of materials: make one of them the default before this one is made inactive.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBOM_3', 'Only an active bill of materials can be made the default.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('frmBOM_9', 'The bill of materials nests too deep or multiplies too far: check it for a loop.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchCard_4', 'Formula %V1% has no work centre: give it one before a batch card is made of it.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchCard_21', 'The plans of this batch card add up to more than its new quantity. Clear its plans?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchCard_22', 'The plans of this batch card add up to less than its new quantity. Clear its plans?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchPlanning_1', 'Batch card %V1% of a master batch is already planned. Remove its plans and plan it again?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsBatchPlanning_2', 'Batch card %V1% is already planned. Remove its plans and plan it again?')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_4', 'This job cannot be changed in its current status.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_5', 'Part of this job is already completed: its allocations cannot be undone.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_8', 'Parts of this job are already picked: its allocations cannot be undone.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_9', 'This job has an open pick job: finish or cancel the pick first.')
INSERT INTO [SysMessage] ([Name], [Description]) VALUES ('clsMFGJob_14', 'Product %V1% has no default routing: no job was made.')
GO


-- Messaging and integration: e-mail, notifications, imports

-- Report printing: report designs and their images (clsPrintingFormat, clsPrintingFormat_ML,
-- clsPrinting, clsImages), which report each form prints (clsFormsReportFormat, clsLANTAVIAForms),
-- and the schedules of timed tasks (clsTaskSchedule, clsTaskScheduleDayTime, cls_MELNEREX_Schedule).
CREATE TABLE [PrintingFormat] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Report] nvarchar(max) NULL,
    [SQL_Statement] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [IsModified] int NOT NULL DEFAULT 0,
    [DoNotRelease] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PrintingFormat_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrintingFormatID] bigint NOT NULL DEFAULT 0,
    [Report] nvarchar(max) NULL,
    [LanguageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Images] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Filename] nvarchar(255) NULL,
    [ImageContent] varbinary(max) NULL,
    [Width] float NOT NULL DEFAULT 0,
    [Height] float NOT NULL DEFAULT 0,
    [Size] float NOT NULL DEFAULT 0,
    [ReleaseTypeID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL
)
GO

CREATE TABLE [PrintingImage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrintingFormatID] bigint NOT NULL DEFAULT 0,
    [ImageID] bigint NOT NULL DEFAULT 0
)
GO

-- The customer price list (CustomerPricingPrinting.PrintPriceList): one row a product priced for the
-- customer (a pricing header whose debtor slot is the customer and which has a product slot) at the
-- price date, from the latest active effective date on or before it.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement]) VALUES ('PRICING_CUSTOMER_RATES',
 '<REPORT><HEADER><TITLE X="0" Y="0" FONT-SIZE="16" BOLD="1">Customer Price List</TITLE><CUSTOMER X="0" Y="10" FONT-SIZE="11">%CUSTOMER_CODE% %CUSTOMER_NAME%</CUSTOMER><PERIOD X="0" Y="16">%DATE_FROM% - %DATE_TO%</PERIOD><LABEL ID="PRODUCT_CODE" X="0" Y="28" BOLD="1">Product</LABEL><LABEL ID="DESCRIPTION" X="35" Y="28" BOLD="1">Description</LABEL><LABEL ID="UOM" X="120" Y="28" BOLD="1">UOM</LABEL><LABEL ID="PRICE" X="140" Y="28" WIDTH="40" ALIGN="RIGHT" BOLD="1">Price</LABEL><LINE X1="0" Y1="34" X2="180" Y2="34"/></HEADER><BODY><DATA ID="PRODUCT_CODE" X="0" Y="36">%PRODUCT_CODE%</DATA><DATA ID="DESCRIPTION" X="35" Y="36" WIDTH="84">%PRODUCT_DESCRIPTION%</DATA><DATA ID="UOM" X="120" Y="36">%UOM%</DATA><DATA ID="PRICE" X="140" Y="36" WIDTH="40" ALIGN="RIGHT">%PRICE%</DATA></BODY><FOOTER><PRINTED X="0" Y="270" FONT-SIZE="7">Printed %PrintedOn% by %UserName%</PRINTED></FOOTER></REPORT>',
 '<|START|=Table>SELECT L.* FROM (SELECT P.[ID] AS [ProductID], D.[DebtorNo] AS [CUSTOMER_CODE], D.[DebtorName] AS [CUSTOMER_NAME], CONVERT(nvarchar(10), %datefrom_fordisplay%, 103) AS [DATE_FROM], CONVERT(nvarchar(10), %dateto_fordisplay%, 103) AS [DATE_TO], P.[Code] AS [PRODUCT_CODE], P.[LongDescription] AS [PRODUCT_DESCRIPTION], ISNULL(U.[Code], '''') AS [UOM], ISNULL((SELECT MIN(QB.[ValuePerUnit]) FROM [PricingQuantityBreak] AS QB WHERE QB.[PricingEffectiveDateID] = ED.[ID] AND QB.[QtyFrom] = (SELECT MIN(Q2.[QtyFrom]) FROM [PricingQuantityBreak] AS Q2 WHERE Q2.[PricingEffectiveDateID] = ED.[ID])), ED.[FixedValue]) AS [PRICE] FROM [PricingEffectiveDate] AS ED INNER JOIN (SELECT X.[HeaderID], X.[TableID], E.[NumField1] AS [TableEnum] FROM (SELECT [ID] AS [HeaderID], [PricingTableTypeID_1] AS [TableTypeID], [PricingTableID_1] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_2] AS [TableTypeID], [PricingTableID_2] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_3] AS [TableTypeID], [PricingTableID_3] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_4] AS [TableTypeID], [PricingTableID_4] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_5] AS [TableTypeID], [PricingTableID_5] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_6] AS [TableTypeID], [PricingTableID_6] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_7] AS [TableTypeID], [PricingTableID_7] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_8] AS [TableTypeID], [PricingTableID_8] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_9] AS [TableTypeID], [PricingTableID_9] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_10] AS [TableTypeID], [PricingTableID_10] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_11] AS [TableTypeID], [PricingTableID_11] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_12] AS [TableTypeID], [PricingTableID_12] AS [TableID] FROM [PricingHeader]) AS X INNER JOIN [Param] AS T ON T.[ID] = X.[TableTypeID] INNER JOIN [Param] AS E ON E.[ID] = T.[NumField1]) AS SD ON SD.[HeaderID] = ED.[PricingHeaderID] AND SD.[TableEnum] = 1 AND SD.[TableID] = %customerid% INNER JOIN [Debtor] AS D ON D.[ID] = SD.[TableID] INNER JOIN (SELECT X.[HeaderID], X.[TableID], E.[NumField1] AS [TableEnum] FROM (SELECT [ID] AS [HeaderID], [PricingTableTypeID_1] AS [TableTypeID], [PricingTableID_1] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_2] AS [TableTypeID], [PricingTableID_2] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_3] AS [TableTypeID], [PricingTableID_3] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_4] AS [TableTypeID], [PricingTableID_4] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_5] AS [TableTypeID], [PricingTableID_5] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_6] AS [TableTypeID], [PricingTableID_6] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_7] AS [TableTypeID], [PricingTableID_7] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_8] AS [TableTypeID], [PricingTableID_8] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_9] AS [TableTypeID], [PricingTableID_9] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_10] AS [TableTypeID], [PricingTableID_10] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_11] AS [TableTypeID], [PricingTableID_11] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_12] AS [TableTypeID], [PricingTableID_12] AS [TableID] FROM [PricingHeader]) AS X INNER JOIN [Param] AS T ON T.[ID] = X.[TableTypeID] INNER JOIN [Param] AS E ON E.[ID] = T.[NumField1]) AS SP ON SP.[HeaderID] = ED.[PricingHeaderID] AND SP.[TableEnum] = 11 INNER JOIN [Product] AS P ON P.[ID] = SP.[TableID] LEFT JOIN (SELECT X.[HeaderID], X.[TableID], E.[NumField1] AS [TableEnum] FROM (SELECT [ID] AS [HeaderID], [PricingTableTypeID_1] AS [TableTypeID], [PricingTableID_1] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_2] AS [TableTypeID], [PricingTableID_2] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_3] AS [TableTypeID], [PricingTableID_3] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_4] AS [TableTypeID], [PricingTableID_4] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_5] AS [TableTypeID], [PricingTableID_5] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_6] AS [TableTypeID], [PricingTableID_6] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_7] AS [TableTypeID], [PricingTableID_7] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_8] AS [TableTypeID], [PricingTableID_8] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_9] AS [TableTypeID], [PricingTableID_9] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_10] AS [TableTypeID], [PricingTableID_10] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_11] AS [TableTypeID], [PricingTableID_11] AS [TableID] FROM [PricingHeader] UNION ALL SELECT [ID] AS [HeaderID], [PricingTableTypeID_12] AS [TableTypeID], [PricingTableID_12] AS [TableID] FROM [PricingHeader]) AS X INNER JOIN [Param] AS T ON T.[ID] = X.[TableTypeID] INNER JOIN [Param] AS E ON E.[ID] = T.[NumField1]) AS SU ON SU.[HeaderID] = ED.[PricingHeaderID] AND SU.[TableEnum] = 32 LEFT JOIN [Param] AS U ON U.[ID] = SU.[TableID] WHERE ED.[Active] = 1 AND ED.[EffectiveDate] <= %date_effective% AND (ED.[EndDate] IS NULL OR ED.[EndDate] >= %date_effective%) AND NOT EXISTS (SELECT 1 FROM [PricingEffectiveDate] AS E2 WHERE E2.[PricingHeaderID] = ED.[PricingHeaderID] AND E2.[Active] = 1 AND E2.[EffectiveDate] <= %date_effective% AND E2.[EffectiveDate] > ED.[EffectiveDate])) AS L LEFT JOIN [ProdReportGroup] AS PRG ON PRG.[ProductID] = L.[ProductID] %pricing_condition% ORDER BY L.[PRODUCT_CODE]<|END|>')
GO

CREATE TABLE [FormsReportFormat] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SystemModuleID] bigint NOT NULL DEFAULT 0,
    [ReportItemID] bigint NOT NULL DEFAULT 0,
    [UseReportFormatID] bigint NOT NULL DEFAULT 0,
    [MELNEREXFormID] bigint NOT NULL DEFAULT 0,
    [DefaultOutputTypeID] bigint NOT NULL DEFAULT 0,
    [FormOverrideID] bigint NOT NULL DEFAULT 0,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [DateUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [TaskSchedule] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskType] int NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [Enabled] int NOT NULL DEFAULT 0,
    [RunNow] int NOT NULL DEFAULT 0,
    [RunNowRequested] datetime NULL,
    [DateLastRun] datetime NULL,
    [DateLastRunCompleted] datetime NULL,
    [DateLastRunSkipped] datetime NULL
)
GO

CREATE TABLE [TaskScheduleDayTime] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskScheduleID] bigint NOT NULL DEFAULT 0,
    [SchedDay] int NOT NULL DEFAULT 0,
    [DayOfWeek] int NOT NULL DEFAULT 0,
    [TimeFrom] nvarchar(20) NULL,
    [TimeTo] nvarchar(20) NULL,
    [ShortMonthDayActionID] bigint NOT NULL DEFAULT 0,
    [WeekendActionID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TaskScheduleConfig] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskScheduleID] bigint NOT NULL DEFAULT 0,
    [ConfigKey] nvarchar(100) NULL,
    [ConfigValue] nvarchar(max) NULL
)
GO

CREATE TABLE [TaskScheduleGroups] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskScheduleID] bigint NOT NULL DEFAULT 0,
    [ScheduledTaskGroupID] bigint NOT NULL DEFAULT 0
)
GO

-- The views every report form reads beside its data (clsLANTAVIAForms, clsMELNEREX_Common):
-- the company's details with its postal address, the same for Bookstore installs, and one row
-- a user for the "Print Info" table, which the query filters by UserID.
CREATE VIEW [_ivCompanyInfo] AS
SELECT [CompanyInfo].[ID], [CompanyInfo].[Name], [CompanyInfo].[TradingName],
       [Address].[Address], [Address].[Suburb], [Address].[State], [Address].[Postcode] AS [PostCode],
       [CompanyInfo].[PostalContact], [CompanyInfo].[OperationContact], [CompanyInfo].[TelephoneNo],
       [CompanyInfo].[FaxNo], [CompanyInfo].[EmailAddress], [CompanyInfo].[ABN], [CompanyInfo].[WebAddress],
       [CompanyInfo].[CompBranch]
FROM [CompanyInfo]
LEFT JOIN [Address] ON [Address].[ID] = [CompanyInfo].[PostalAddressID]
GO

CREATE VIEW [_ivCompanyInfo_Thai] AS
SELECT * FROM [_ivCompanyInfo]
GO

CREATE VIEW [_ivPrintInfo] AS
SELECT [ID] AS [UserID], [Username], [Name], GETDATE() AS [PrintDate]
FROM [User]
GO

-- Imports: templates that map a file's columns to system fields, code mappings, and the
-- parameter descriptions (each parameter list's fields and what they reference) that imports and
-- sync read (clsImportTemplate, clsImportTemplateMapping, clsImportMapping, clsImportTemplates,
-- clsParamVar, clsSync, clsSyncConfig).
CREATE TABLE [ImportTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [FileType] int NOT NULL DEFAULT 0,
    [FileStructure] int NOT NULL DEFAULT 0,
    [ImportType] int NOT NULL DEFAULT 0,
    [IsDefault] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [GroupByColumnName] nvarchar(255) NULL,
    [CreatedDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUpdatedBy] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ImportTemplateMapping] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ImportTemplateID] bigint NOT NULL DEFAULT 0,
    [LineType] int NOT NULL DEFAULT 0,
    [SourceName] nvarchar(255) NULL,
    [SystemField] nvarchar(255) NULL
)
GO

CREATE TABLE [ImportMapping] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MappingType] int NOT NULL DEFAULT 0,
    [MappingData] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [Numfield1] float NOT NULL DEFAULT 0,
    [Flagfield1] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdatedDate] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ParamDescHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ParamName] nvarchar(100) NULL,
    [Description] nvarchar(255) NULL,
    [Editable] int NOT NULL DEFAULT 1,
    [PartlyEditableFlag] int NOT NULL DEFAULT 0,
    [GroupID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [OrderBy] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [EnteredDate] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ParamDescField] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ParamDescHeaderID] bigint NOT NULL DEFAULT 0,
    [FieldType] int NOT NULL DEFAULT 0,
    [FieldCounter] int NOT NULL DEFAULT 0,
    [Mandatory] int NOT NULL DEFAULT 0,
    [Position] int NOT NULL DEFAULT 0,
    [Width] int NOT NULL DEFAULT 0,
    [Height] int NOT NULL DEFAULT 0,
    [ShowInList] int NOT NULL DEFAULT 0,
    [ReferenceFlag] int NOT NULL DEFAULT 0,
    [RefParamID] bigint NOT NULL DEFAULT 0,
    [RefNonParamID] bigint NOT NULL DEFAULT 0,
    [UniqueFlag] int NOT NULL DEFAULT 0,
    [UserMaintainableFlag] int NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Comments] nvarchar(max) NULL,
    [DateFormat] nvarchar(50) NULL
)
GO

-- The web and file exports' log of each notification sent (clsNotificationLog), and the
-- receivers of each SMS in the SMS log (clsSendSMS and its providers).
CREATE TABLE [NotificationLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NotificationID] bigint NOT NULL DEFAULT 0,
    [DocumentTypeID] bigint NOT NULL DEFAULT 0,
    [DocumentID] bigint NOT NULL DEFAULT 0,
    [HTTPStatusCode] int NOT NULL DEFAULT 0,
    [Request] nvarchar(max) NULL,
    [Response] nvarchar(max) NULL,
    [Message] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [CreateByID] bigint NOT NULL DEFAULT 0,
    [CreateDate] datetime NULL
)
GO

CREATE TABLE [SMSLogLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SMSLogID] bigint NOT NULL DEFAULT 0,
    [TelephoneNo] nvarchar(50) NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [ExternalMessageID] nvarchar(255) NULL,
    [ErrorMessage] nvarchar(max) NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

-- Telephone numbers of debtors, creditors, users and the like (ReferenceType and ReferenceID
-- name the owner; clsTelephone).
CREATE TABLE [Telephone] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TelephoneTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceType] int NOT NULL DEFAULT 0,
    [TelephoneNo] nvarchar(50) NULL,
    [IsDefault] int NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL
)
GO

-- Data Wizard (MELNEREX): builders with their views and fields, reports with their columns and
-- criteria, the user views, and per-record form overrides (clsMELNEREX_*, cls_MELNEREX_*).
CREATE TABLE [MELNEREX_Builder] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [UseManualSQLString] int NOT NULL DEFAULT 0,
    [ManualSQLString] nvarchar(max) NULL,
    [dxFilterString] nvarchar(max) NULL,
    [sqlFilterString] nvarchar(max) NULL,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [IsModified] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [ModuleID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MELNEREX_Builder_View] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [MELNEREXBuilderID] bigint NOT NULL DEFAULT 0,
    [ViewAlias] nvarchar(255) NULL,
    [ViewOrder] int NOT NULL DEFAULT 0,
    [JoinType] int NOT NULL DEFAULT 0,
    [JoinToViewID] bigint NOT NULL DEFAULT 0,
    [JoinToField] nvarchar(255) NULL,
    [JoinFromField] nvarchar(255) NULL
)
GO

CREATE TABLE [MELNEREX_Builder_Field] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MELNEREXBuilderID] bigint NOT NULL DEFAULT 0,
    [MELNEREXBuilderViewID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [FieldAlias] nvarchar(255) NULL,
    [IncludeInSearch] int NOT NULL DEFAULT 0,
    [AdvancedSearchType] int NOT NULL DEFAULT 0,
    [TotalPerPage] int NOT NULL DEFAULT 0,
    [DefaultSearch] int NOT NULL DEFAULT 0,
    [FieldOrder] int NOT NULL DEFAULT 0,
    [SortBy] int NOT NULL DEFAULT 0,
    [SortAscending] int NOT NULL DEFAULT 0,
    [SupressInReport] int NOT NULL DEFAULT 0,
    [TotalFunction] int NOT NULL DEFAULT 0,
    [SortOrder] int NOT NULL DEFAULT 0,
    [Width] int NOT NULL DEFAULT 0,
    [SqlDataType] int NOT NULL DEFAULT 0,
    [IsVirtual] int NOT NULL DEFAULT 0,
    [VirtualString] nvarchar(255) NULL,
    [DisplayFormat] nvarchar(255) NULL
)
GO

CREATE TABLE [MELNEREX_Report] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MELNEREXBuilderID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [OperatorType] int NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [IsModified] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [ExportXLSX] int NOT NULL DEFAULT 0,
    [ExportPDF] int NOT NULL DEFAULT 0,
    [ExportHTML] int NOT NULL DEFAULT 0,
    [ExportTXT] int NOT NULL DEFAULT 0,
    [ExportFileName] nvarchar(255) NULL,
    [ExportTXTFieldSeperator] nvarchar(255) NULL,
    [ExportFileExtension] nvarchar(255) NULL,
    [ExportTXTFileIncludesHeaders] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [AutoRowHeight] int NOT NULL DEFAULT 0,
    [FitColumnsToWindow] int NOT NULL DEFAULT 0,
    [ShowGroupFooters] int NOT NULL DEFAULT 0,
    [ModuleID] bigint NOT NULL DEFAULT 0,
    [ExportFilePath] nvarchar(255) NULL
)
GO

CREATE TABLE [MELNEREX_Report_Column] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MELNEREXReportID] bigint NOT NULL DEFAULT 0,
    [ColumnName] nvarchar(255) NULL,
    [AbsoluteIndex] int NOT NULL DEFAULT 0,
    [VisibleIndex] int NOT NULL DEFAULT 0,
    [ColumnTypeName] nvarchar(255) NULL,
    [FormatString] nvarchar(255) NULL,
    [GroupIndex] int NOT NULL DEFAULT 0,
    [GroupInterval] nvarchar(255) NULL,
    [HeaderDisplayFormat] nvarchar(255) NULL,
    [HeaderSummaryType] int NOT NULL DEFAULT 0,
    [HeaderFormat] nvarchar(255) NULL,
    [FooterName] nvarchar(255) NULL,
    [FooterSummaryType] int NOT NULL DEFAULT 0,
    [FooterFormat] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [ColumnWidth] int NOT NULL DEFAULT 0,
    [ColumnSummaryType] int NOT NULL DEFAULT 0,
    [ColumnSummaryFormat] nvarchar(255) NULL,
    [Sortorder] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MELNEREX_Report_Criteria] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MELNEREXReportID] bigint NOT NULL DEFAULT 0,
    [IsMainCriteria] int NOT NULL DEFAULT 0,
    [FieldAlias] nvarchar(255) NULL,
    [SearchTypeEnum] int NOT NULL DEFAULT 0,
    [SearchString] nvarchar(255) NULL,
    [RangeFrom] nvarchar(255) NULL,
    [RangeTo] nvarchar(255) NULL,
    [UseFromDate] int NOT NULL DEFAULT 0,
    [DateFrom] datetime NULL,
    [UseToDate] int NOT NULL DEFAULT 0,
    [DateTo] datetime NULL,
    [SqlDataType] int NOT NULL DEFAULT 0,
    [AdvancedSearchType] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MELNEREX_View] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [SQL_Statement] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [DateEntered] datetime NULL
)
GO

CREATE TABLE [MELNEREX_FormsOverride] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReportItemID] bigint NOT NULL DEFAULT 0,
    [OverrideID] bigint NOT NULL DEFAULT 0,
    [RefTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [MELNEREXFormID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdatedDate] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

-- Timed tasks and imports: task runs with their exceptions and actions, column mappings of
-- imported files, file transfer steps, the automated test set-up (clsTaskHeader, clsTaskException,
-- clsTaskActions, clsTaskColumnMapping*, clsDT_Action, clsTaskSchedulerTestConfiguration).
CREATE TABLE [TaskHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskScheduleID] bigint NOT NULL DEFAULT 0,
    [TaskTypeID] bigint NOT NULL DEFAULT 0,
    [ProcessStart] datetime NULL,
    [Processed] int NOT NULL DEFAULT 0,
    [Exceptions] int NOT NULL DEFAULT 0,
    [ProcessEnd] datetime NULL,
    [FileName] nvarchar(255) NULL,
    [Report] nvarchar(max) NULL,
    [Warnings] int NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TaskException] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TaskHeaderID] bigint NOT NULL DEFAULT 0,
    [FileLineNo] bigint NOT NULL DEFAULT 0,
    [Exception] nvarchar(255) NULL
)
GO

CREATE TABLE [TaskActions] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ActionType] int NOT NULL DEFAULT 0,
    [ReferenceType] int NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [Status] int NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [ProcessedDate] datetime NULL,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [TaskColumnMappingHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ScheduledTaskID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [FileFormat] nvarchar(255) NULL,
    [CreatedDate] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [TaskColumnMapping] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [HeaderID] bigint NOT NULL DEFAULT 0,
    [ColumnID] bigint NOT NULL DEFAULT 0,
    [ColumnIn] nvarchar(255) NULL
)
GO

CREATE TABLE [DT_Action] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Action] bigint NOT NULL DEFAULT 0,
    [IPAddress] nvarchar(255) NULL,
    [JobID] bigint NOT NULL DEFAULT 0,
    [Password] nvarchar(255) NULL,
    [PortNo] int NOT NULL DEFAULT 0,
    [SequenceNo] int NOT NULL DEFAULT 0,
    [SourceDirectory] nvarchar(255) NULL,
    [SourceFile] nvarchar(255) NULL,
    [TargetDirectory] nvarchar(255) NULL,
    [TargetFile] nvarchar(255) NULL,
    [TransferType] int NOT NULL DEFAULT 0,
    [Username] nvarchar(255) NULL,
    [UseSSLEncryption] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DT_ActionType] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Enum] int NOT NULL DEFAULT 0,
    [Code] nvarchar(50) NULL
)
GO

CREATE TABLE [DT_TransferType] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Enum] int NOT NULL DEFAULT 0,
    [Code] nvarchar(50) NULL
)
GO

CREATE TABLE [SYS_TaskScheduleAutomatedTestConfiguration] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TestName] nvarchar(255) NULL,
    [XMLSettingsFileName] nvarchar(255) NULL,
    [Database] nvarchar(255) NULL,
    [SchedulerInstance] nvarchar(255) NULL,
    [TaskName] nvarchar(255) NULL,
    [ClassName] nvarchar(255) NULL,
    [InputFilePath] nvarchar(255) NULL,
    [OutputFilePath] nvarchar(255) NULL,
    [CompareOutputFilePath] nvarchar(255) NULL,
    [ClientName] nvarchar(255) NULL
)
GO

CREATE TABLE [EDI_ProcessingLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocumentID] bigint NOT NULL DEFAULT 0,
    [EDIType] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DataMapDesignLayout] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Attribute] nvarchar(255) NULL,
    [DataMapSelectID] bigint NOT NULL DEFAULT 0,
    [TableName] nvarchar(255) NULL,
    [TableTypeEnum] int NOT NULL DEFAULT 0,
    [Value] nvarchar(255) NULL
)
GO

CREATE TABLE [EventSetupTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [TemplateName] nvarchar(255) NULL
)
GO

CREATE TABLE [WebUserPasswordRequest] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WebUserID] bigint NOT NULL DEFAULT 0,
    [RequestID] uniqueidentifier NULL,
    [RequestDateTime] datetime NULL
)
GO

-- System: menus and their icons, login and reprint audits, archiving, numbers, barcodes, serial
-- ports, saved selections, widgets, release notes, time zones, address corrections, documents.
CREATE TABLE [MenuStructure] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GUID] uniqueidentifier NULL,
    [MenuItemTypeEnum] int NOT NULL DEFAULT 0,
    [MenuName] nvarchar(255) NULL,
    [CustomDocumentID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [SortingPosition] int NOT NULL DEFAULT 0,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastNTUserName] nvarchar(255) NULL,
    [LastUpdatedID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [SuperUserOnly] int NOT NULL DEFAULT 0,
    [Level] int NOT NULL DEFAULT 0,
    [CustomCreatedByID] bigint NOT NULL DEFAULT 0,
    [CustomDateCreated] datetime NULL,
    [CustomUpdatedByID] bigint NOT NULL DEFAULT 0,
    [CustomDateUpdated] datetime NULL,
    [SearchField1Text] nvarchar(max) NULL,
    [ImageNameID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [MenuIcon] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ThemeID] bigint NOT NULL DEFAULT 0,
    [ImageNameID] bigint NOT NULL DEFAULT 0,
    [ImageData] varbinary(max) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [MimeType] nvarchar(255) NULL
)
GO

CREATE TABLE [LoginAudit] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] bigint NOT NULL DEFAULT 0,
    [IPAddress] nvarchar(255) NULL,
    [MachineName] nvarchar(255) NULL,
    [VersionNumber] nvarchar(255) NULL,
    [LoginTime] datetime NULL,
    [LogoutTime] datetime NULL,
    [ScreenWidth] int NOT NULL DEFAULT 0,
    [ScreenHeight] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [RePrintAuditLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReportItem] int NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReprintReasonID] bigint NOT NULL DEFAULT 0,
    [ManualReason] nvarchar(255) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [AuthorisationUserID] bigint NOT NULL DEFAULT 0,
    [PrintWhen] datetime NULL,
    [PrintCount] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ScriptErrors] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ErrorDescription] nvarchar(max) NULL,
    [DocumentNo] nvarchar(50) NULL,
    [DocumentType] int NOT NULL DEFAULT 0,
    [WhenLogged] datetime NULL
)
GO

CREATE TABLE [ArchiveSetup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ArchiveDatabaseName] nvarchar(255) NULL,
    [LinkedServerName] nvarchar(255) NULL,
    [IPAddress] nvarchar(255) NULL,
    [PortNo] int NOT NULL DEFAULT 0,
    [UserName] nvarchar(255) NULL,
    [Password] nvarchar(255) NULL,
    [LastRunDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ArchiveTableGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [ModuleID] bigint NOT NULL DEFAULT 0,
    [AlwaysPurgeOnlyFlag] int NOT NULL DEFAULT 0,
    [PurgeOnlyDefaultFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [ArchiveGroupSetup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ArchiveTableGroupID] bigint NOT NULL DEFAULT 0,
    [MonthsToKeep] int NOT NULL DEFAULT 0,
    [ArchiveFlag] int NOT NULL DEFAULT 0,
    [PurgeOnlyFlag] int NOT NULL DEFAULT 0,
    [LastArchiveSucceededFlag] int NOT NULL DEFAULT 0,
    [LastArchivedDate] datetime NULL,
    [ArchivedUpToDate] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [ArchiveTable] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ArchiveTableGroupID] bigint NOT NULL DEFAULT 0,
    [GroupMasterFlag] int NOT NULL DEFAULT 0,
    [IsModified] int NOT NULL DEFAULT 0,
    [TableName] nvarchar(255) NULL,
    [ParentTableName] nvarchar(255) NULL,
    [ParentFieldName] nvarchar(255) NULL,
    [ChildFieldName] nvarchar(255) NULL,
    [ArchiveDateFieldName] nvarchar(255) NULL,
    [ArchiveInActiveOnlyFlag] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [CommonNumber] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocNumber] nvarchar(50) NULL,
    [WhenGenerated] datetime NULL
)
GO

CREATE TABLE [BarcodeNumber] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Barcode] nvarchar(255) NULL,
    [WhenGenerated] datetime NULL
)
GO

CREATE TABLE [BarCodeInfo] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL,
    [Symbology] int NOT NULL DEFAULT 0,
    [CharSet] int NOT NULL DEFAULT 0,
    [ShowText] int NOT NULL DEFAULT 0,
    [AutoModule] int NOT NULL DEFAULT 0,
    [ModuleWidth] decimal(18,6) NOT NULL DEFAULT 0,
    [Width] decimal(18,6) NOT NULL DEFAULT 0,
    [Height] decimal(18,6) NOT NULL DEFAULT 0,
    [Orientation] int NOT NULL DEFAULT 0,
    [Alignment] int NOT NULL DEFAULT 0,
    [FontSize] decimal(18,6) NOT NULL DEFAULT 0,
    [ShowParentheses] int NOT NULL DEFAULT 0,
    [FontStyle] int NOT NULL DEFAULT 0,
    [TextAlignment] int NOT NULL DEFAULT 0,
    [Font] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [IsModified] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [BarCodeRead] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Active] int NOT NULL DEFAULT 1,
    [CanBeCustomerProductCode] int NOT NULL DEFAULT 0,
    [CanBeSupplierProductCode] int NOT NULL DEFAULT 0,
    [CharForBatchDate] nvarchar(255) NULL,
    [CharForBatchLot] nvarchar(255) NULL,
    [CharForGrade] nvarchar(255) NULL,
    [CharForProduct] nvarchar(255) NULL,
    [CharForProductBarcode] nvarchar(255) NULL,
    [CharForProductPart2] nvarchar(255) NULL,
    [CharForProductPart3] nvarchar(255) NULL,
    [CharForProductPart4] nvarchar(255) NULL,
    [CharForQuantity] nvarchar(255) NULL,
    [CharForSerialNo] nvarchar(255) NULL,
    [CharForUOM] nvarchar(255) NULL,
    [CharForUseBy] nvarchar(255) NULL,
    [Code] nvarchar(255) NULL,
    [DefinitionDisplay] nvarchar(max) NULL,
    [Description] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LongDescription] nvarchar(max) NULL,
    [MapConstants] nvarchar(255) NULL,
    [MapFields] nvarchar(255) NULL,
    [MaxLength] int NOT NULL DEFAULT 0,
    [MinLength] int NOT NULL DEFAULT 0,
    [SpecificPrincipalID] bigint NOT NULL DEFAULT 0,
    [SpecificSupplierID] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [UnmatchedBarcodes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Barcode] nvarchar(255) NULL,
    [BarcodeScanLogID] bigint NOT NULL DEFAULT 0,
    [ScanWhen] datetime NULL
)
GO

CREATE TABLE [ComPortCommands] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BufferSize] int NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ComPort] nvarchar(255) NULL,
    [BaudRate] nvarchar(255) NULL,
    [Databits] nvarchar(255) NULL,
    [Parity] nvarchar(255) NULL,
    [StopBits] nvarchar(255) NULL,
    [ComMessage] nvarchar(max) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [Created] datetime NULL
)
GO

CREATE TABLE [SelectionHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProgramsReference] nvarchar(255) NULL,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [SelectionDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SelectionHeaderID] bigint NOT NULL DEFAULT 0,
    [ProgramsFieldName] nvarchar(255) NULL,
    [FieldDescription] nvarchar(max) NULL,
    [Value1] nvarchar(255) NULL,
    [Value2] nvarchar(255) NULL,
    [Value3] nvarchar(255) NULL,
    [Value4] nvarchar(255) NULL,
    [Value5] nvarchar(255) NULL,
    [Value6] nvarchar(255) NULL,
    [SelectionType] nvarchar(255) NULL,
    [Value1ID] bigint NOT NULL DEFAULT 0,
    [Value2ID] bigint NOT NULL DEFAULT 0,
    [Value3ID] bigint NOT NULL DEFAULT 0,
    [Value4ID] bigint NOT NULL DEFAULT 0,
    [Value5ID] bigint NOT NULL DEFAULT 0,
    [Value6ID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [Widget] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WidgetLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WidgetID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Textifled1] nvarchar(255) NULL
)
GO

CREATE TABLE [ReleaseNotes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TFSChangeSetID] int NOT NULL DEFAULT 0,
    [DeveloperText] nvarchar(max) NULL,
    [ClientText] nvarchar(max) NULL,
    [clientprefs] nvarchar(255) NULL,
    [ChangeDate] datetime NULL,
    [VersionNo] nvarchar(255) NULL,
    [ModuleName] nvarchar(255) NULL,
    [UserName] nvarchar(255) NULL,
    [Screen] nvarchar(255) NULL,
    [Bug] bit NOT NULL DEFAULT 0,
    [QANotes] nvarchar(max) NULL,
    [LPTaskURL] nvarchar(255) NULL,
    [LANTAVIASupportNo] nvarchar(255) NULL
)
GO

CREATE TABLE [TimeZone] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Offset] int NOT NULL DEFAULT 0,
    [DSTUsedFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TimeZoneDSTDate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TimeZoneID] bigint NOT NULL DEFAULT 0,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL
)
GO

CREATE TABLE [AddressCorrection] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Address] nvarchar(255) NULL,
    [Suburb] nvarchar(255) NULL,
    [PostCode] nvarchar(255) NULL,
    [StateCode] nvarchar(255) NULL,
    [CountryCode] nvarchar(255) NULL,
    [StateIDFix] bigint NOT NULL DEFAULT 0,
    [CountryIDFix] bigint NOT NULL DEFAULT 0,
    [NameFix] nvarchar(255) NULL,
    [AddressFix] nvarchar(255) NULL,
    [SuburbFix] nvarchar(255) NULL,
    [PostCodeFix] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [OpenTimes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Type] int NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [StartDayEnum] int NOT NULL DEFAULT 0,
    [StartTime] datetime NULL,
    [StartDayID] bigint NOT NULL DEFAULT 0,
    [EndDayEnum] int NOT NULL DEFAULT 0,
    [EndTime] datetime NULL,
    [EndDayID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SenderReceiverDepot] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [AreaID] bigint NOT NULL DEFAULT 0,
    [Distance] float NOT NULL DEFAULT 0,
    [IsDefault] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SignatureImage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ImageContent] varbinary(max) NULL,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeEnum] int NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DocumentMaster] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CRMNoteID] bigint NOT NULL DEFAULT 0,
    [DocumentPath] nvarchar(255) NULL,
    [DocumentName] nvarchar(255) NULL,
    [CreateByID] bigint NOT NULL DEFAULT 0,
    [CreateDate] datetime NULL,
    [GroupID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [DocumentFile] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [LocalName] nvarchar(255) NULL,
    [NameOnServer] nvarchar(255) NULL,
    [SavedDate] datetime NULL,
    [Version] int NOT NULL DEFAULT 0,
    [DocumentFileType] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [Documentation] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DocumentationNo] nvarchar(255) NULL,
    [DocumentationType] int NOT NULL DEFAULT 0,
    [ModuleID] bigint NOT NULL DEFAULT 0,
    [VersionStart] float NOT NULL DEFAULT 0,
    [VersionEnd] float NOT NULL DEFAULT 0,
    [InternalUse] int NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Notes] nvarchar(max) NULL,
    [Documentation] nvarchar(255) NULL,
    [Status] int NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdatedID] bigint NOT NULL DEFAULT 0,
    [LastUpdatedDate] datetime NULL
)
GO

CREATE TABLE [DG_EPGDocument] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Document] varbinary(max) NULL,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [DateEntered] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [ThirdPartyDocument] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BillToAccount] nvarchar(255) NULL,
    [CreatePDF] int NOT NULL DEFAULT 0,
    [Currency] nvarchar(255) NULL,
    [DateCreated] datetime NULL,
    [DiscountPercent] decimal(18,6) NOT NULL DEFAULT 0,
    [DiscountTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [DocumentStorageCatID] bigint NOT NULL DEFAULT 0,
    [DueDateText] nvarchar(max) NULL,
    [HeaderNote] nvarchar(max) NULL,
    [FooterNote] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LinkedToDocReference] bigint NOT NULL DEFAULT 0,
    [OurDebtorID] bigint NOT NULL DEFAULT 0,
    [OurDocReferenceID] bigint NOT NULL DEFAULT 0,
    [OurDocReferenceType] int NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceDate] datetime NULL,
    [InvoiceNumber] nvarchar(255) NULL,
    [OrderNumber] nvarchar(255) NULL,
    [Warehouse] nvarchar(255) NULL,
    [BillToAddressID] bigint NOT NULL DEFAULT 0,
    [BillToName] nvarchar(255) NULL,
    [BillToContactName] nvarchar(255) NULL,
    [BillToTelephoneNo] nvarchar(255) NULL,
    [DestinationAddressID] bigint NOT NULL DEFAULT 0,
    [DestinationName] nvarchar(255) NULL,
    [Carrier] nvarchar(255) NULL,
    [SalesRep] nvarchar(255) NULL,
    [PaymentTerms] nvarchar(255) NULL,
    [TaxTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [ThirdPartyDocumentLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductNumber] nvarchar(255) NULL,
    [ProductDescription] nvarchar(max) NULL,
    [Quantity] float NOT NULL DEFAULT 0,
    [ThirdPartyDocumentID] bigint NOT NULL DEFAULT 0,
    [ProductWarehouse] nvarchar(255) NULL,
    [UnitOfMeasure] nvarchar(255) NULL,
    [UnitPrice] decimal(18,6) NOT NULL DEFAULT 0,
    [PriceUOM] nvarchar(255) NULL,
    [DiscountPercent] decimal(18,6) NOT NULL DEFAULT 0,
    [SubTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TaxTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [TotalAmount] decimal(18,6) NOT NULL DEFAULT 0
)
GO

CREATE TABLE [RMS_Records] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [RecordNo] nvarchar(255) NULL,
    [Title] nvarchar(255) NULL,
    [Subject] nvarchar(255) NULL,
    [Reference] nvarchar(255) NULL,
    [Creator] nvarchar(255) NULL,
    [BarCode] nvarchar(255) NULL,
    [RFID] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ParentID] bigint NOT NULL DEFAULT 0,
    [ActStatusID] bigint NOT NULL DEFAULT 0,
    [CurStatusID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [LocationID] bigint NOT NULL DEFAULT 0,
    [SignoutID] bigint NOT NULL DEFAULT 0,
    [DueDate] datetime NULL,
    [RecordTypeID] bigint NOT NULL DEFAULT 0,
    [ProjectID] bigint NOT NULL DEFAULT 0,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [ClassificationID] bigint NOT NULL DEFAULT 0,
    [OwnerID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [DisposalID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [SecurityLevelID] bigint NOT NULL DEFAULT 0,
    [Tab1ID] bigint NOT NULL DEFAULT 0,
    [Tab2ID] bigint NOT NULL DEFAULT 0,
    [Tab3ID] bigint NOT NULL DEFAULT 0,
    [Tab4ID] bigint NOT NULL DEFAULT 0,
    [Tab5ID] bigint NOT NULL DEFAULT 0,
    [UserField1ID] bigint NOT NULL DEFAULT 0,
    [UserField2ID] bigint NOT NULL DEFAULT 0,
    [UserField3ID] bigint NOT NULL DEFAULT 0,
    [UserField4ID] bigint NOT NULL DEFAULT 0,
    [UserField5ID] bigint NOT NULL DEFAULT 0,
    [ReservationID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [RecordImage] varbinary(max) NULL
)
GO

-- Support desk and CRM: support notes with their lines, tasks, histories and incident details,
-- their documents, and prospects (clsSupport*, clsIssuesEmail, clsSupportEmail, clsProspect).
CREATE TABLE [Support_Notes] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TxnNo] nvarchar(255) NULL,
    [TxnDate] datetime NULL,
    [TxnTime] datetime NULL,
    [EnteredDate] datetime NULL,
    [EstCompDate] datetime NULL,
    [CompletedDate] datetime NULL,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [Contact] nvarchar(255) NULL,
    [SupplierContact] nvarchar(255) NULL,
    [ReportedBy] nvarchar(max) NULL,
    [AllocatedToID] bigint NOT NULL DEFAULT 0,
    [FollowUpByID] bigint NOT NULL DEFAULT 0,
    [CustReference] nvarchar(255) NULL,
    [CategoryID] bigint NOT NULL DEFAULT 0,
    [PriorityID] bigint NOT NULL DEFAULT 0,
    [ClassID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [CodeID] bigint NOT NULL DEFAULT 0,
    [ProgressionStatusID] bigint NOT NULL DEFAULT 0,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [FinStatusID] bigint NOT NULL DEFAULT 0,
    [ModDescription] nvarchar(max) NULL,
    [ModDetailDescription] nvarchar(max) NULL,
    [NoteDescription] nvarchar(max) NULL,
    [FollowUpDescription] nvarchar(max) NULL,
    [Detail] nvarchar(max) NULL,
    [FixDetail] nvarchar(max) NULL,
    [SpecificationDoc] nvarchar(255) NULL,
    [TotalHrs] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeableFlag] int NOT NULL DEFAULT 0,
    [EmailedToLP] int NOT NULL DEFAULT 0,
    [ChargeByFlag] int NOT NULL DEFAULT 0,
    [SingleUnitChargeFlag] int NOT NULL DEFAULT 0,
    [EffectPeriodicSupportFlag] int NOT NULL DEFAULT 0,
    [ChargeHrs] float NOT NULL DEFAULT 0,
    [ChargeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeSub] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeGST] decimal(18,6) NOT NULL DEFAULT 0,
    [ChargeAmt] decimal(18,6) NOT NULL DEFAULT 0,
    [SupportIncAmount] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0,
    [InvoiceTotal] decimal(18,6) NOT NULL DEFAULT 0,
    [InvoiceDate] datetime NULL,
    [InvoiceDesc] nvarchar(255) NULL,
    [ExternalSysLink] nvarchar(255) NULL,
    [ExternalSysEmailLink] nvarchar(255) NULL,
    [StatusNote] nvarchar(max) NULL,
    [FollowupDate] datetime NULL,
    [CreatedDateTime] datetime NULL,
    [LastUpdated] datetime NULL,
    [CreatedByUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdatedByUserID] bigint NOT NULL DEFAULT 0,
    [NumRemindersSent] bigint NOT NULL DEFAULT 0,
    [LastReminderSent] datetime NULL,
    [EmailedToTRL] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SupportLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNoteID] bigint NOT NULL DEFAULT 0,
    [LineType] int NOT NULL DEFAULT 0,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [TransactionDate] datetime NULL,
    [LineDetail] nvarchar(max) NULL,
    [Hours] float NOT NULL DEFAULT 0,
    [Rate] float NOT NULL DEFAULT 0,
    [Extension] float NOT NULL DEFAULT 0,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [SupportTask] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNotesID] bigint NOT NULL DEFAULT 0,
    [Detail] nvarchar(max) NULL,
    [CodeID] bigint NOT NULL DEFAULT 0,
    [ProgressionID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [AssignedTo] bigint NOT NULL DEFAULT 0,
    [EnteredBy] bigint NOT NULL DEFAULT 0,
    [UpdatedBy] bigint NOT NULL DEFAULT 0,
    [FollowUpDate] datetime NULL,
    [CompletionDate] datetime NULL,
    [CompletionDate_Estimation] datetime NULL,
    [EnteredDate] datetime NULL,
    [LastUpdated] datetime NULL,
    [NumRemindersSent] bigint NOT NULL DEFAULT 0,
    [LastReminderSent] datetime NULL
)
GO

CREATE TABLE [SupportActivityHistory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNoteID] bigint NOT NULL DEFAULT 0,
    [StartDate] datetime NULL,
    [EndDate] datetime NULL,
    [StatusChangedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SupportFollowUpHistory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNoteID] bigint NOT NULL DEFAULT 0,
    [FollowUpDate] datetime NULL,
    [FollowUpAllocateToID] bigint NOT NULL DEFAULT 0,
    [FollowUpPriorityID] bigint NOT NULL DEFAULT 0,
    [FollowUpStatusID] bigint NOT NULL DEFAULT 0,
    [FollowUpEnteredByID] bigint NOT NULL DEFAULT 0,
    [FollowUpDescription] nvarchar(max) NULL,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [SupportStatusHistory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNoteID] bigint NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [StatusChangedDate] datetime NULL,
    [StatusChangedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [SupportIncidentDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNotesID] bigint NOT NULL DEFAULT 0,
    [IssueRelatedToEnum] int NOT NULL DEFAULT 0,
    [ProductCode] nvarchar(255) NULL,
    [ProductDesc] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [BatchSerial] nvarchar(255) NULL,
    [BatchSerialID] bigint NOT NULL DEFAULT 0,
    [UseByDate] datetime NULL,
    [MFGDate] datetime NULL,
    [TimeReceived] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [IncidentNumber] nvarchar(255) NULL,
    [ProgressionStatusID] bigint NOT NULL DEFAULT 0,
    [DetailHistory] nvarchar(max) NULL,
    [SupplierID] bigint NOT NULL DEFAULT 0,
    [IssueTypeID] bigint NOT NULL DEFAULT 0,
    [Comp_ProductCode] nvarchar(255) NULL,
    [Comp_ProductDesc] nvarchar(255) NULL,
    [Comp_ProductID] bigint NOT NULL DEFAULT 0,
    [Comp_BatchSerial] nvarchar(255) NULL,
    [Comp_BatchSerialID] bigint NOT NULL DEFAULT 0,
    [Comp_UseByDate] datetime NULL,
    [Comp_MFGDate] datetime NULL,
    [ClassID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Document_Support_Note] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SupportNoteID] bigint NOT NULL DEFAULT 0,
    [DocumentPath] nvarchar(255) NULL,
    [DocumentName] nvarchar(255) NULL,
    [CreateByID] bigint NOT NULL DEFAULT 0,
    [CreateDate] datetime NULL
)
GO

CREATE TABLE [CRM_Prospect] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProspectNo] nvarchar(50) NULL,
    [ProspectName] nvarchar(255) NULL,
    [PostalAddressID] bigint NOT NULL DEFAULT 0,
    [PostalContactPerson] nvarchar(255) NULL
)
GO

-- Point of sale: tills and their floats, screens, groups and their controls, terminals, employee
-- groups, activity log, loyalty customers (clsPOS*, clsTill*, clsLoyaltyCustomer*).
CREATE TABLE [Till] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [BankAccountID] bigint NOT NULL DEFAULT 0,
    [PrinterID] bigint NOT NULL DEFAULT 0,
    [CashDrawerID] bigint NOT NULL DEFAULT 0,
    [CashBalance] float NOT NULL DEFAULT 0,
    [CutPaperID] bigint NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [Created] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [PettyCashBankAccountID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TillRegisterFloat] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TillRegisterID] bigint NOT NULL DEFAULT 0,
    [DenominationID] bigint NOT NULL DEFAULT 0,
    [PaymentMethodID] bigint NOT NULL DEFAULT 0,
    [Quantity] bigint NOT NULL DEFAULT 0,
    [IsClosingBalance] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedBy] bigint NOT NULL DEFAULT 0,
    [ApprovedBy] bigint NOT NULL DEFAULT 0,
    [Amount] decimal(18,6) NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL
)
GO

CREATE TABLE [POSScreen] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AdditionalLogging] bit NOT NULL DEFAULT 0,
    [LaybyWithheldPercentage] decimal(18,6) NOT NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [Barcode] nvarchar(255) NULL,
    [ScreenName] nvarchar(255) NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [POSGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [PreviousGroupName] nvarchar(255) NULL,
    [POSScreenID] bigint NOT NULL DEFAULT 0,
    [DisplayName] nvarchar(255) NULL
)
GO

CREATE TABLE [POSGroupScreen] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSScreenID] bigint NOT NULL DEFAULT 0,
    [POSGroupID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [POSFunction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSGroupID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ShortcutKey] nvarchar(255) NULL
)
GO

CREATE TABLE [POSClickFunction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [State] int NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ClickFunction] nvarchar(255) NULL,
    [Sequence] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [ApplyToObject] nvarchar(255) NULL,
    [FullDescription] nvarchar(max) NULL
)
GO

CREATE TABLE [POSAttribute] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [Changed] bit NOT NULL DEFAULT 0,
    [AttributeName] nvarchar(255) NULL,
    [AttributeValue] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [POSGrid] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SQLStatementName] nvarchar(max) NULL,
    [POSGroupID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL
)
GO

CREATE TABLE [POSImage] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSGroupID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL
)
GO

CREATE TABLE [POSLabel] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSGroupID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL
)
GO

CREATE TABLE [POSTextbox] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSGroupID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [POSTreeList] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSGroupID] bigint NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL
)
GO

CREATE TABLE [POSTerminalGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [POSTerminalGroupMachine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSScreenGroupID] bigint NOT NULL DEFAULT 0,
    [MachineName] nvarchar(255) NULL,
    [FriendlyName] nvarchar(255) NULL,
    [TillID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [POSTerminalGroupID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [POSTerminalGroupScreen] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSScreenGroupID] bigint NOT NULL DEFAULT 0,
    [POSScreenGroupName] nvarchar(255) NULL,
    [POSScreenID] bigint NOT NULL DEFAULT 0,
    [ScreenName] nvarchar(255) NULL,
    [POSTerminalGroupID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [POSEmployeeGroup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [NotLoggedInGroup] int NOT NULL DEFAULT 0,
    [Name] nvarchar(255) NULL
)
GO

CREATE TABLE [POSEmployeeGroupEmployee] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSEmployeeGroupID] bigint NOT NULL DEFAULT 0,
    [EmployeeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [POSEmployeeGroupFunction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [POSEmployeeGroupID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [POSActivityLog] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EmployeeID] bigint NOT NULL DEFAULT 0,
    [POSActivityID] int NOT NULL DEFAULT 0,
    [TillRegisterID] bigint NOT NULL DEFAULT 0,
    [ActivityTime] datetime NULL,
    [SalesOrderID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [LoyaltyCustomer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [AddressID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(255) NULL,
    [FirstName] nvarchar(255) NULL,
    [Surname] nvarchar(255) NULL,
    [Points] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [PreferredStaffID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1,
    [TaxExempt] int NOT NULL DEFAULT 0,
    [Business] int NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [LoyaltyCustomerCard] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LoyaltyCustomerID] bigint NOT NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [StatusID] bigint NOT NULL DEFAULT 0
)
GO

-- Other business classes whose names the area split does not catch: event scanning photos and
-- their PDA queue, barcode scan files, quote lines, fleet fuel and tracking, trip plans and work
-- diaries with their pre-trip questions, delivery cycles, DG matrix, address mappings; cycle counts,
-- stocktakes, departments, kit products, forecast offsets; cost centres, standing journals and FCM
-- registers.
CREATE TABLE [EventScanningPhotos] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(100) NULL,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [ScanActionID] int NOT NULL DEFAULT 0,
    [FileName] nvarchar(255) NULL,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [PDA_EventScanningPhotoQueue] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PDAUID] nvarchar(100) NULL,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [ScanActionID] int NOT NULL DEFAULT 0,
    [FileName] nvarchar(255) NULL,
    [FileContent] varbinary(max) NULL,
    [Latitude] float NOT NULL DEFAULT 0,
    [Longitude] float NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CNBarcodeScanFile] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FileName] nvarchar(255) NULL,
    [LocationRefTypeID] bigint NOT NULL DEFAULT 0,
    [LocationRefID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL
)
GO

CREATE TABLE [TMS_CNBarcodeScanFileLines] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CNBarcodeScanFileID] bigint NOT NULL DEFAULT 0,
    [TrackingID] bigint NOT NULL DEFAULT 0,
    [Barcode] nvarchar(255) NULL,
    [CNItemDetailID] bigint NOT NULL DEFAULT 0,
    [Scanned] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_CNQuoteLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [LineNumber] int NOT NULL DEFAULT 0,
    [Reference] nvarchar(255) NULL,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(255) NULL,
    [CommodityID] bigint NOT NULL DEFAULT 0,
    [Items] float NOT NULL DEFAULT 0,
    [Pallets] float NOT NULL DEFAULT 0,
    [PalletTypeID] bigint NOT NULL DEFAULT 0,
    [PalletSpaces] float NOT NULL DEFAULT 0,
    [Weight] float NOT NULL DEFAULT 0,
    [Width] float NOT NULL DEFAULT 0,
    [Length] float NOT NULL DEFAULT 0,
    [Height] float NOT NULL DEFAULT 0,
    [Cubic] float NOT NULL DEFAULT 0,
    [StartAmount] float NOT NULL DEFAULT 0,
    [EndAmount] float NOT NULL DEFAULT 0,
    [NetAmount] float NOT NULL DEFAULT 0,
    [Density] float NOT NULL DEFAULT 0,
    [ChargeQuantity] float NOT NULL DEFAULT 0,
    [ChargingMethodID] bigint NOT NULL DEFAULT 0,
    [ChargeRate] float NOT NULL DEFAULT 0,
    [ChargeFixedAmt] float NOT NULL DEFAULT 0,
    [MinChargeAmt] float NOT NULL DEFAULT 0,
    [TaxID] bigint NOT NULL DEFAULT 0,
    [LineTax] float NOT NULL DEFAULT 0,
    [LineTotal] float NOT NULL DEFAULT 0,
    [Comment] nvarchar(255) NULL,
    [QtItems] float NOT NULL DEFAULT 0,
    [QtPallets] float NOT NULL DEFAULT 0,
    [QtPalletTypeID] bigint NOT NULL DEFAULT 0,
    [QtPalletSpaces] float NOT NULL DEFAULT 0,
    [QtWeight] float NOT NULL DEFAULT 0,
    [QtWidth] float NOT NULL DEFAULT 0,
    [QtLength] float NOT NULL DEFAULT 0,
    [QtHeight] float NOT NULL DEFAULT 0,
    [QtCubic] float NOT NULL DEFAULT 0,
    [QtDensity] float NOT NULL DEFAULT 0,
    [FreightTypeID] bigint NOT NULL DEFAULT 0,
    [DGFreightFlag] int NOT NULL DEFAULT 0,
    [DGClassID] bigint NOT NULL DEFAULT 0,
    [DGSubClassID] bigint NOT NULL DEFAULT 0,
    [DGUNIDNumber] nvarchar(255) NULL,
    [DGShippingDesc] nvarchar(255) NULL,
    [DGPackGroupID] bigint NOT NULL DEFAULT 0,
    [DGPackTypeDesc] nvarchar(255) NULL,
    [DGNumberOfPacks] int NOT NULL DEFAULT 0,
    [DGQty] float NOT NULL DEFAULT 0,
    [DG_UOMID] bigint NOT NULL DEFAULT 0,
    [DGWeightValue] float NOT NULL DEFAULT 0,
    [DGWeightType] int NOT NULL DEFAULT 0,
    [CommodityDetailDesc] nvarchar(255) NULL,
    [CalcDescription] nvarchar(255) NULL,
    [PricedOK] int NOT NULL DEFAULT 0,
    [CubicWeight] float NOT NULL DEFAULT 0,
    [ManualPrice] float NOT NULL DEFAULT 0,
    [UseManualPrice] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_FuelTransaction] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TypeID] bigint NOT NULL DEFAULT 0,
    [TransNumber] nvarchar(255) NULL,
    [TransDate] datetime NULL,
    [PaymentTypeID] bigint NOT NULL DEFAULT 0,
    [AccountCardID] bigint NOT NULL DEFAULT 0,
    [LocationID] bigint NOT NULL DEFAULT 0,
    [LocationDesc] nvarchar(255) NULL,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [ManifestJobType] int NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [IndicatedOdomKms] int NOT NULL DEFAULT 0,
    [ActualOdomKms] int NOT NULL DEFAULT 0,
    [DistanceTravelled] int NOT NULL DEFAULT 0,
    [FuelTypeID] bigint NOT NULL DEFAULT 0,
    [Litres] float NOT NULL DEFAULT 0,
    [Price] float NOT NULL DEFAULT 0,
    [Discount] float NOT NULL DEFAULT 0,
    [Rebate] float NOT NULL DEFAULT 0,
    [TransFee] float NOT NULL DEFAULT 0,
    [TotalPrice] float NOT NULL DEFAULT 0,
    [RefNumber] nvarchar(255) NULL,
    [Validated] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [Comment] nvarchar(max) NULL
)
GO

CREATE TABLE [TMS_FleetTracking] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [DepotID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ArrivedDate] datetime NULL,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [TransportPackageID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_TripPlan] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TripPlanNo] nvarchar(255) NULL,
    [FromManifestID] bigint NOT NULL DEFAULT 0,
    [ToManifestID] bigint NOT NULL DEFAULT 0,
    [FromDepotID] bigint NOT NULL DEFAULT 0,
    [ToDepotID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [CasualName] nvarchar(255) NULL,
    [CasualApprovedFlag] int NOT NULL DEFAULT 0,
    [RouteCodeID] bigint NOT NULL DEFAULT 0,
    [TotalKM] bigint NOT NULL DEFAULT 0,
    [EstDrivingTime] float NOT NULL DEFAULT 0,
    [EstOtherTime] float NOT NULL DEFAULT 0,
    [EstTotalTripTime] float NOT NULL DEFAULT 0,
    [UseBFMFlag] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TimeZoneID] bigint NOT NULL DEFAULT 0,
    [EstStartDateTime] datetime NULL,
    [EstFinishDateTime] datetime NULL,
    [PrintedFlag] int NOT NULL DEFAULT 0,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [QuestionSetID] bigint NOT NULL DEFAULT 0,
    [PlanBreachFlag] int NOT NULL DEFAULT 0,
    [PlanCompBreachFlag] int NOT NULL DEFAULT 0,
    [ActualBreachFlag] int NOT NULL DEFAULT 0,
    [ActualCompBreachFlag] int NOT NULL DEFAULT 0,
    [FleetSleeperFlag] int NOT NULL DEFAULT 0,
    [MedLicenceOverrideFlag] int NOT NULL DEFAULT 0,
    [OverrideUserID] bigint NOT NULL DEFAULT 0,
    [FleetRego] nvarchar(255) NULL
)
GO

CREATE TABLE [TMS_TripPlanEstLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LineTime] datetime NULL,
    [BreakTypeID] bigint NOT NULL DEFAULT 0,
    [BreakLength] float NOT NULL DEFAULT 0,
    [CompliesFlag] int NOT NULL DEFAULT 0,
    [CompCompliesFlag] int NOT NULL DEFAULT 0,
    [Location] nvarchar(255) NULL,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [TripPlanID] bigint NOT NULL DEFAULT 0,
    [RuleID] bigint NOT NULL DEFAULT 0,
    [BreachTime] datetime NULL
)
GO

CREATE TABLE [TMS_TripPlanActLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TripPlanID] bigint NOT NULL DEFAULT 0,
    [LineTime] datetime NULL,
    [BreakTypeID] bigint NOT NULL DEFAULT 0,
    [BreakLength] float NOT NULL DEFAULT 0,
    [Odometer] int NOT NULL DEFAULT 0,
    [Location] nvarchar(255) NULL,
    [CompliesFlag] int NOT NULL DEFAULT 0,
    [CompCompliesFlag] int NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [RuleID] bigint NOT NULL DEFAULT 0,
    [BreachTime] datetime NULL,
    [PreTripAnswerID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_ManualTripPlan] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TripPlanNo] nvarchar(255) NULL,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [RouteCodeID] bigint NOT NULL DEFAULT 0,
    [FromDepotID] bigint NOT NULL DEFAULT 0,
    [ToDepotID] bigint NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [DriverID] bigint NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [TotalKm] decimal(18,6) NOT NULL DEFAULT 0,
    [EstimatedDrivingTime] decimal(18,6) NOT NULL DEFAULT 0,
    [EstimatedOtherTime] decimal(18,6) NOT NULL DEFAULT 0,
    [EstimatedTotalTripTime] decimal(18,6) NOT NULL DEFAULT 0,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [TimeZoneID] bigint NOT NULL DEFAULT 0,
    [EstimatedStartDateTime] datetime NULL,
    [EstimatedFinishDateTime] datetime NULL,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL
)
GO

CREATE TABLE [TMS_ManualTripPlanLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ManualTripPlanID] bigint NOT NULL DEFAULT 0,
    [ActivityID] bigint NOT NULL DEFAULT 0,
    [LocationStart] nvarchar(255) NULL,
    [LocationEnd] nvarchar(255) NULL,
    [Km] decimal(18,6) NOT NULL DEFAULT 0,
    [TravelTime] decimal(18,6) NOT NULL DEFAULT 0,
    [ActivityTime] decimal(18,6) NOT NULL DEFAULT 0,
    [StartTime] datetime NULL,
    [ArriveTime] datetime NULL,
    [EndTime] datetime NULL,
    [Notes] nvarchar(max) NULL,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [Position] bigint NOT NULL DEFAULT 0,
    [TotalItems] bigint NOT NULL DEFAULT 0,
    [DebtorName] nvarchar(255) NULL,
    [CommodityCode] nvarchar(255) NULL
)
GO

CREATE TABLE [TMS_WorkDiaryLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WorkDiaryID] bigint NOT NULL DEFAULT 0,
    [LineTime] datetime NULL,
    [Odometer] int NOT NULL DEFAULT 0,
    [FleetID] bigint NOT NULL DEFAULT 0,
    [TripPlanID] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [Location] nvarchar(255) NULL,
    [WorkingFlag] int NOT NULL DEFAULT 0,
    [BreachFlag] int NOT NULL DEFAULT 0,
    [CompBreachFlag] int NOT NULL DEFAULT 0,
    [RuleID] bigint NOT NULL DEFAULT 0,
    [ReasonID] bigint NOT NULL DEFAULT 0,
    [PreTripAnswerID] bigint NOT NULL DEFAULT 0,
    [RegistrationNo] nvarchar(255) NULL,
    [NonCompReasonID] bigint NOT NULL DEFAULT 0,
    [GPSWorkingFlag] int NOT NULL DEFAULT 0,
    [GPSOdometer] int NOT NULL DEFAULT 0,
    [GPSLocation] nvarchar(255) NULL,
    [ManualEditFlag] int NOT NULL DEFAULT 0,
    [GPSLineStartTime] datetime NULL,
    [GPSLineEndTime] datetime NULL,
    [GPSLineType] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL
)
GO

CREATE TABLE [TMS_Question] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Question] nvarchar(255) NULL,
    [ExpectedAnswer] nvarchar(255) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [IncorrectPrompt] nvarchar(255) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [AnswerRequiredFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_QuestionSet] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [LastUpdatedByID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [QuestionSetID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_QuestionSetLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [QuestionSetID] bigint NOT NULL DEFAULT 0,
    [LineNo] int NOT NULL DEFAULT 0,
    [QuestionID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_PreTripAnswer] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AnswerTime] datetime NULL,
    [VehicleTypeID] bigint NOT NULL DEFAULT 0,
    [QuestionSetID] bigint NOT NULL DEFAULT 0,
    [SignatureImage] varbinary(max) NULL
)
GO

CREATE TABLE [TMS_PreTripAnswerLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LineNo] int NOT NULL DEFAULT 0,
    [QuestionID] bigint NOT NULL DEFAULT 0,
    [AnswerValue] int NOT NULL DEFAULT 0,
    [GPSAnswerValue] int NOT NULL DEFAULT 0,
    [PreTripAnswerID] bigint NOT NULL DEFAULT 0,
    [ManualEditFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_DelivCycleSetup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StartDate] datetime NULL,
    [NumCycleWeeks] int NOT NULL DEFAULT 0,
    [Monday_Valid] int NOT NULL DEFAULT 0,
    [Tuesday_Valid] int NOT NULL DEFAULT 0,
    [Wednesday_Valid] int NOT NULL DEFAULT 0,
    [Thursday_Valid] int NOT NULL DEFAULT 0,
    [Friday_valid] int NOT NULL DEFAULT 0,
    [Saturday_valid] int NOT NULL DEFAULT 0,
    [Sunday_valid] int NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_DGMatrix] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DGUNIDNumber1] nvarchar(255) NULL,
    [DGUNIDNumber2] nvarchar(255) NULL,
    [DGClassID1] bigint NOT NULL DEFAULT 0,
    [DGClassID2] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [TMS_SenderReceiverMapping] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [AddressCode] nvarchar(255) NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [EnteredDate] datetime NULL,
    [Description] nvarchar(max) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WMS_CycleCountSetup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UngradedOnlyFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_CycleCountDays] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [MondayFlag] int NOT NULL DEFAULT 0,
    [TuesdayFlag] int NOT NULL DEFAULT 0,
    [WednesdayFlag] int NOT NULL DEFAULT 0,
    [ThursdayFlag] int NOT NULL DEFAULT 0,
    [FridayFlag] int NOT NULL DEFAULT 0,
    [SaturdayFlag] int NOT NULL DEFAULT 0,
    [SundayFlag] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_CycleCountCategory] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [MinCounts] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_CycleCountHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CountDate] datetime NULL,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [UngradedOnlyFlag] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [WMS_CycleCountLine] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [CycleCountID] bigint NOT NULL DEFAULT 0,
    [CycleCountHeaderID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Stocktake] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ProductGroupID] bigint NOT NULL DEFAULT 0,
    [AreaID] bigint NOT NULL DEFAULT 0,
    [BinLocationID_From] bigint NOT NULL DEFAULT 0,
    [BinLocationID_To] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0,
    [ReportGroupID] bigint NOT NULL DEFAULT 0,
    [StocktakeStatusID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [Printed] int NOT NULL DEFAULT 0,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [SnapshotNo] nvarchar(255) NULL,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [CustomerID] bigint NOT NULL DEFAULT 0,
    [OnlyOwnStock] int NOT NULL DEFAULT 0,
    [NoTransUntilDate] datetime NULL,
    [EndOfMonthFlag] int NOT NULL DEFAULT 0,
    [ExcludeAlreadyCounted] int NOT NULL DEFAULT 0,
    [AisleFrom] int NOT NULL DEFAULT 0,
    [AisleTo] int NOT NULL DEFAULT 0,
    [ExcludeFinishedStock] int NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [CycleCountID] bigint NOT NULL DEFAULT 0,
    [GradedStockCountEnum] int NOT NULL DEFAULT 0,
    [IsFullWarehouseStocktake] int NOT NULL DEFAULT 0,
    [IsFullWarehouseByPrincipal] int NOT NULL DEFAULT 0,
    [GradeID] bigint NOT NULL DEFAULT 0,
    [ZeroStockFlag] int NOT NULL DEFAULT 0,
    [ZeroStockSinceDate] datetime NULL,
    [AccessRatingID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [StocktakeCycleCountSummary] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [StocktakeID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [PrincipalID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [WMS_Department] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(255) NULL,
    [Description] nvarchar(max) NULL,
    [ParentDepartmentID] bigint NOT NULL DEFAULT 0,
    [CanContainProductFlag] int NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [LastUpdated] datetime NULL,
    [EnteredByID] bigint NOT NULL DEFAULT 0,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [ProdKitProd] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [KitProductID] bigint NOT NULL DEFAULT 0,
    [KitQuantity] float NOT NULL DEFAULT 0,
    [Sequence] nvarchar(255) NULL,
    [KitProductGroupID] bigint NOT NULL DEFAULT 0,
    [ShowOnReceipt] int NOT NULL DEFAULT 0,
    [ExcludeFromSalesStats] int NOT NULL DEFAULT 0,
    [Mandatory] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [SalesForecastOffset] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [PeriodID] bigint NOT NULL DEFAULT 0,
    [ProductID] bigint NOT NULL DEFAULT 0,
    [WarehouseID] bigint NOT NULL DEFAULT 0,
    [ForecastOffsetQty] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FMS_GL_CostCentre] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(255) NULL,
    [RequiresApproval] int NOT NULL DEFAULT 0,
    [Active] int NOT NULL DEFAULT 1
)
GO

CREATE TABLE [FMS_GL_CostCentre_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GL_CostCentreID] bigint NOT NULL DEFAULT 0,
    [LanguageID] bigint NOT NULL DEFAULT 0,
    [Code] nvarchar(50) NULL,
    [Description] nvarchar(255) NULL
)
GO

CREATE TABLE [FMS_StandingJNLHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Active] int NOT NULL DEFAULT 1,
    [Amount] float NOT NULL DEFAULT 0,
    [CreatedByID] bigint NOT NULL DEFAULT 0,
    [DateCreated] datetime NULL,
    [JournalDescription] nvarchar(max) NULL,
    [JournalTypeID] bigint NOT NULL DEFAULT 0,
    [LastUpDated] datetime NULL,
    [LastUsedDate] datetime NULL,
    [StandingJNLCode] nvarchar(255) NULL,
    [UpdatedByID] bigint NOT NULL DEFAULT 0,
    [JournalDate] datetime NULL,
    [PostedDate] datetime NULL
)
GO

CREATE TABLE [FMS_StandingJNLDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Amount] float NOT NULL DEFAULT 0,
    [CurrencyID] bigint NOT NULL DEFAULT 0,
    [Description] nvarchar(max) NULL,
    [ExchangeRate] decimal(18,6) NOT NULL DEFAULT 0,
    [GL_AccountID] bigint NOT NULL DEFAULT 0,
    [GL_LocationID] bigint NOT NULL DEFAULT 0,
    [JournalHeaderID] bigint NOT NULL DEFAULT 0,
    [JournalLineNo] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [FCMRegisterHeader] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [RegisterNo] nvarchar(255) NULL,
    [DateFrom] datetime NULL,
    [DateTo] datetime NULL,
    [TotalAmount] float NOT NULL DEFAULT 0,
    [Notes] nvarchar(max) NULL,
    [CreatedBy] bigint NOT NULL DEFAULT 0,
    [CreatedDate] datetime NULL,
    [StatusID] bigint NOT NULL DEFAULT 0,
    [FCM_FILE] nvarchar(255) NULL,
    [FCM_Filename] nvarchar(255) NULL
)
GO

CREATE TABLE [FCMRegisterDetail] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FCMRegisterHeaderID] bigint NOT NULL DEFAULT 0,
    [InvoiceID] bigint NOT NULL DEFAULT 0
)
GO

-- The e-mail and SMS logs' lists (clsParamVar finds each by its enum value in NumField1): the run
-- types EMAILLOG_RUN_TYPE (EnumEmailLogRunType) and EMAILLOGDETAIL_RUN_TYPE
-- (EnumEmailLogDetailRunType), the line statuses EMAILLOGDETAIL_STATUS (EnumEmailLogDetailStatus,
-- also in TextField1) and the log statuses EMAILLOG_STATUS
-- (EnumEmailLogStatus; TextField1 the line status an SMS log of that status answers to, NumField1
-- 25 the unread log that clsSMSLog creates); the manifest lines' SMS statuses
-- (EnumManifestSmsStatus) and the e-mail log's number series.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '1', 'Invoice', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '2', 'Statement', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '3', 'Purchase order', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '4', 'Consignment', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '5', 'Purchase forecast', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '6', 'Purchase credit', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '7', 'Remittance', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '8', 'Pallet load', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '9', 'CRM Notes', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '10', 'Creditor invoice', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '11', 'Subcontractor payment', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '12', 'Customer order', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '13', 'Support note', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '14', 'Customer order cancelled', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '15', 'Data wizard report', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '16', 'Data wizard form', 16)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '17', 'Pre delivery confirmation', 17)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '18', 'Customer order import exceptions', 18)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '19', 'Sales order quote', 19)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '20', 'Pro forma invoice sales quote', 20)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '21', 'Pro forma invoice sales order', 21)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '22', 'Consignment POD', 22)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '23', 'Pickup notification', 23)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '24', 'Rejected customer order', 24)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '25', 'Stock order', 25)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '26', 'Consign pre delivery', 26)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '27', 'Manifest consignment non scanned alert', 27)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '28', 'Consignment audit log', 28)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '29', 'Consignment in transit alert', 29)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '30', 'Document template', 30)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '31', 'Consignment pickup in transit alert', 31)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '32', 'Consign invoice cust summary', 32)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '33', 'Consignment created alert', 33)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '34', 'Consignment pickups and deliveries started alert', 34)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '35', 'Consignment next job alert', 35)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '36', 'Manifest with consignments', 36)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '37', 'Stock Order QA', 37)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '38', 'Purchase order receipt fulfilled sales orders', 38)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '39', 'Notifications', 39)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '40', 'Manifest SPA', 40)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '41', 'Manifest', 41)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '42', 'Consignment quote', 42)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '43', 'API', 43)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '44', 'Manifest without consignments', 44)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOG_RUN_TYPE', '45', 'Data wizard document', 45)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '0', 'None', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '1', 'Consignment', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '2', 'Manual credit notes', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '3', 'Manual invoice', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '4', 'Sales order', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '5', 'Purchase order', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '6', 'Statement', 6)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '7', 'WMS Invoice', 7)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '8', 'Consignment note', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '9', 'Invoice', 9)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '10', 'Purchase forecast', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '11', 'Purchase credit', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '12', 'Remittance advice', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '13', 'Pallet load', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '14', 'CRM Notes', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '15', 'Creditor invoice', 15)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '16', 'Subcontractor payment', 16)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '17', 'Customer order', 17)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '18', 'Support note', 18)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '19', 'Customer order cancelled', 19)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '20', 'Data wizard report', 20)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '21', 'Data wizard form', 21)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '22', 'Pre delivery confirmation', 22)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '23', 'Customer order import exceptions', 23)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '24', 'Sales order quote', 24)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '25', 'Pro forma invoice sales quote', 25)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '26', 'Pro forma invoice sales order', 26)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '27', 'Consignment POD', 27)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '28', 'Pickup notification', 28)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '29', 'Rejected customer order', 29)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '30', 'Stock order', 30)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '31', 'Consign pre delivery', 31)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '32', 'Manifest consignment non scanned alert', 32)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '33', 'Consignment audit log', 33)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '34', 'Consignment in transit alert', 34)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '35', 'Document template', 35)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '36', 'Consignment pickup in transit alert', 36)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '37', 'Consign invoice cust summary', 37)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '38', 'Manifest with consignments', 38)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '39', 'Stock Order QA', 39)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '40', 'Purchase order receipt fulfilled sales orders', 40)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '41', 'Notifications', 41)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '42', 'Manifest SPA', 42)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '43', 'Manifest to driver', 43)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '44', 'Consignment quote created', 44)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '45', 'Consignment quote to customer', 45)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '46', 'Datawizard document', 46)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '47', 'Consignment quote', 47)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('EMAILLOGDETAIL_RUN_TYPE', '48', 'Manifest without consignments', 48)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '1', 'Send successful', 1, '1')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '2', 'Resend successful', 2, '2')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '3', 'Resend fail', 3, '3')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '4', 'Pending', 4, '4')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '5', 'Send fail', 5, '5')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '6', 'Manual complete', 6, '6')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '7', 'Created', 7, '7')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '8', 'Web pending', 8, '8')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '9', 'Cancel', 9, '9')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '10', 'Create email failed', 10, '10')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '17', 'Outstanding', 17, '17')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '21', 'Completed', 21, '21')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '22', 'Aborted', 22, '22')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '23', 'Rejected', 23, '23')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '24', 'Bad address', 24, '24')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOGDETAIL_STATUS', '25', 'Unread', 25, '25')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOG_STATUS', '1', 'Pending', 1, '4')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOG_STATUS', '2', 'In progress', 2, '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOG_STATUS', '3', 'Complete', 3, '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOG_STATUS', '4', 'Fail', 4, '')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOG_STATUS', '5', 'Incomplete', 5, '24')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EMAILLOG_STATUS', '25', 'Created', 25, '7')
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_SMS_STATUS', '0', 'Unknown', 0)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_SMS_STATUS', '1', 'Manifest notify sent', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_SMS_STATUS', '2', 'Manifest next job sent', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MANIFEST_SMS_STATUS', '3', 'Manifest next job failed', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [NumField2], [TextField1], [TextField2], [TextField3]) VALUES ('AUTO_NUMBER', 'EMAIL_LOG_HEADER', 'E-mail log number', 6, 1, 'EmailLogHeader', 'RunningNo', 'EL')
-- The mailing type of an event's notification e-mail (clsEvent gives Generic to the event types with
-- no type of their own) and its merge query (TextField1), to which clsMailMerge adds WHERE [ID] = the
-- notification's ID; it gives the template <<CONSIGNMENT_NUMBER>>, the event's consignment's number.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1], [TextField1]) VALUES ('EXPORT_MAILING_TYPE', 'GENERIC', 'Generic', 302, 'EXPORT_MAILING_GENERIC')
INSERT INTO [SQL_Statements] ([Name], [SQL_Statement]) VALUES ('EXPORT_MAILING_GENERIC', 'SELECT * FROM (SELECT [Notification].[ID], [TMS_Consignment].[Consignment_Number]
 FROM [Notification] INNER JOIN [Event] ON [Event].[ID] = [Notification].[EventID] LEFT JOIN [TMS_Consignment] ON [TMS_Consignment].[ID] = [Event].[ConsignmentID]) AS [N]')
GO

-- The report formats and outputs a report item's forms report format names (clsLANTAVIAForms:
-- LANTAVIA_FORMS_REPORT_FORMAT by enumLANTAVIAFormsReportFormat, LANTAVIA_FORMS_REPORT_DESTINATION by
-- enumLANTAVIAFormsOutputDestination) and the data source types of a form (MELNEREX_INPUT_DATASOURCE_TYPE
-- by enumMELNEREXInputDataSourceType), each by its enum value in NumField1 and Code.
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_FORMAT', '1', 'Legacy', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_FORMAT', '10', 'Data wizard', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_FORMAT', '11', 'Form', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_FORMAT', '12', 'Print XML', 12)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_FORMAT', '13', 'Multi presentation client report', 13)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_FORMAT', '14', 'RDLC', 14)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_DESTINATION', '1', 'Preview', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_DESTINATION', '2', 'Printer', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_DESTINATION', '4', 'PDF file', 4)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_DESTINATION', '5', 'HTML file', 5)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('LANTAVIA_FORMS_REPORT_DESTINATION', '8', 'Image file', 8)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MELNEREX_INPUT_DATASOURCE_TYPE', '1', 'SQL view', 1)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MELNEREX_INPUT_DATASOURCE_TYPE', '2', 'SQL stored procedure', 2)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MELNEREX_INPUT_DATASOURCE_TYPE', '3', 'Query builder', 3)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MELNEREX_INPUT_DATASOURCE_TYPE', '10', 'Builder', 10)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MELNEREX_INPUT_DATASOURCE_TYPE', '11', 'Report', 11)
INSERT INTO [Param] ([Param], [Code], [Description], [NumField1]) VALUES ('MELNEREX_INPUT_DATASOURCE_TYPE', '12', 'Table', 12)
GO

-- The recipient created tax invoice (clsCreditorInvoice.PrintInvoiceToPDF, the subcontractor and
-- driver payments: PrintingFormat FMS_RecipientCreatedInvoice, %InvoiceID% the creditor invoice):
-- one page a distribution line of the invoice.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement]) VALUES ('FMS_RecipientCreatedInvoice',
 '<REPORT><TITLE X="0" Y="0" FONT-SIZE="16" BOLD="1">Recipient Created Tax Invoice</TITLE><INVOICE X="0" Y="10">%InvoiceNo% of %InvoiceDate%</INVOICE><CREDITOR X="0" Y="16">%CreditorCode% %CreditorName%</CREDITOR><LINE X1="0" Y1="24" X2="180" Y2="24"/><DESCRIPTION X="0" Y="26" WIDTH="130">%Description%</DESCRIPTION><AMOUNT X="140" Y="26" WIDTH="40" ALIGN="RIGHT">%Amount%</AMOUNT><PRINTED X="0" Y="270" FONT-SIZE="7">Printed %PrintedOn% by %UserName%</PRINTED></REPORT>',
 '<|START|=Table>SELECT I.[InvoiceNo], I.[InvoiceDate], C.[Code] AS [CreditorCode], C.[Name] AS [CreditorName], D.[Description], D.[Amount] FROM [FMS_CreditorInvoice] AS I INNER JOIN [FMS_CreditorInvoiceDist] AS D ON D.[CreditorInvoiceID] = I.[ID] LEFT JOIN [Creditor] AS C ON C.[ID] = I.[CreditorID] WHERE I.[ID] = %InvoiceID% ORDER BY D.[ID]<|END|>')
GO

-- The manual invoice (clsTMSInvoicePrint_Detail: PrintingFormat TMS_ManualInvoice, %invoiceid% the
-- invoice; %type_enum_creditnotes% and %type_enum_quote% the record types, by their enum value, of a
-- credit note and a quote): one page an invoice line.
INSERT INTO [PrintingFormat] ([Name], [Report], [SQL_Statement]) VALUES ('TMS_ManualInvoice',
 '<REPORT><TITLE X="0" Y="0" FONT-SIZE="16" BOLD="1">%DocumentTitle%</TITLE><INVOICE X="0" Y="10">%InvoiceNo%</INVOICE><CUSTOMER X="0" Y="16">%CustCode% %CustName%</CUSTOMER><LINE X1="0" Y1="24" X2="180" Y2="24"/><NOTES X="0" Y="26" WIDTH="110">%Notes%</NOTES><QTY X="115" Y="26" WIDTH="20" ALIGN="RIGHT">%Qty%</QTY><AMOUNT X="140" Y="26" WIDTH="40" ALIGN="RIGHT">%Amount%</AMOUNT><TOTAL X="140" Y="40" WIDTH="40" ALIGN="RIGHT" BOLD="1">%TotalAmount%</TOTAL><PRINTED X="0" Y="270" FONT-SIZE="7">Printed %PrintedOn% by %UserName%</PRINTED></REPORT>',
 '<|START|=Table>SELECT CASE (SELECT [NumField1] FROM [Param] WHERE [Param].[ID] = H.[Type_InvCred]) WHEN %type_enum_creditnotes% THEN ''Credit Note'' WHEN %type_enum_quote% THEN ''Quote'' ELSE ''Tax Invoice'' END AS [DocumentTitle], H.[InvoiceNo], H.[CustCode], H.[CustName], H.[TotalAmount], L.[Notes], L.[Qty], L.[Amount] FROM [FMS_InvoiceHeader] AS H INNER JOIN [FMS_InvoiceLines] AS L ON L.[InvoiceHeaderID] = H.[ID] WHERE H.[ID] = %invoiceid% ORDER BY L.[ID]<|END|>')
GO

-- Document templates: letters e-mailed to a debtor (clsDocumentTemplate, clsEmail_DocumentTemplate)
CREATE TABLE [DocumentTemplate] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GroupID] bigint NOT NULL DEFAULT 0,
    [CRMCategoryID] bigint NOT NULL DEFAULT 0,
    [CRMNoteID] bigint NOT NULL DEFAULT 0,
    [ReceiverEmailTypeID] bigint NOT NULL DEFAULT 0,
    [SendAsOneEmail] int NOT NULL DEFAULT 0,
    [Template_Code] nvarchar(50) NULL,
    [Template_Name] nvarchar(255) NULL,
    [Template_Detail] nvarchar(max) NULL,
    [Active] int NOT NULL DEFAULT 1,
    [Subject] nvarchar(255) NULL,
    [Sender] nvarchar(255) NULL,
    [TemplateContent_HTML] varbinary(max) NULL
)
GO

-- Events and the notifications made from them (clsEvent, clsEventSetup, clsCreateNotification, clsProcessNotification)
CREATE TABLE [Event] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EventDate] datetime NULL,
    [EventTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceTypeID] bigint NOT NULL DEFAULT 0,
    [ReferenceID] bigint NOT NULL DEFAULT 0,
    [ReferenceID2] bigint NOT NULL DEFAULT 0,
    [ManifestID] bigint NOT NULL DEFAULT 0,
    [ConsignmentID] bigint NOT NULL DEFAULT 0,
    [CNItemLineID] bigint NOT NULL DEFAULT 0,
    [StockOrderID] bigint NOT NULL DEFAULT 0,
    [CustomerOrderID] bigint NOT NULL DEFAULT 0,
    [ReportingDelaySeconds] bigint NOT NULL DEFAULT 0,
    [NotificationEnabled] bit NOT NULL DEFAULT 0,
    [EventProcessed] bit NOT NULL DEFAULT 0,
    [UserID] bigint NOT NULL DEFAULT 0,
    [EventGroupGuid] uniqueidentifier NULL
)
GO

CREATE TABLE [EventSetup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [EventTypeID] bigint NOT NULL DEFAULT 0,
    [DataTypeID] bigint NOT NULL DEFAULT 0,
    [DeliveryTypeID] bigint NOT NULL DEFAULT 0,
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0,
    [Url] nvarchar(255) NOT NULL DEFAULT '',
    [FileName] nvarchar(255) NOT NULL DEFAULT '',
    [FileExtension] nvarchar(50) NOT NULL DEFAULT '',
    [FileLocation] nvarchar(255) NOT NULL DEFAULT '',
    [FileIncludesHeaders] int NOT NULL DEFAULT 0,
    [FieldSeparator] nvarchar(10) NOT NULL DEFAULT '',
    [Active] int NOT NULL DEFAULT 1,
    [TemplateID] bigint NOT NULL DEFAULT 0,
    [EmailTemplateID] bigint NOT NULL DEFAULT 0,
    [SMSTemplateID] bigint NOT NULL DEFAULT 0,
    [APIKey] nvarchar(255) NULL,
    [APIToken] nvarchar(max) NULL,
    [APIAuthorisationTypeID] bigint NOT NULL DEFAULT 0,
    [UserName] nvarchar(100) NULL,
    [Password] nvarchar(100) NULL,
    [ImageFormatID] bigint NOT NULL DEFAULT 0,
    [ImageSourceField] nvarchar(100) NULL,
    [FTPSecureFlag] int NOT NULL DEFAULT 0,
    [UseSFTPFlag] int NOT NULL DEFAULT 0,
    [SFTPPrivateKey] nvarchar(max) NULL,
    [SFTPPrivateKeyPassphrase] nvarchar(255) NULL,
    [SFTPServerFingerprint] nvarchar(255) NULL,
    [SFTPAuthorisationTypeID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Notification] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EventTypeID] bigint NOT NULL DEFAULT 0,
    [EventID] bigint NOT NULL DEFAULT 0,
    [NotificationDate] datetime NULL,
    [NotificationDataTypeID] bigint NOT NULL DEFAULT 0,
    [NotificationDeliveryTypeID] bigint NOT NULL DEFAULT 0,
    [NotificationProcessed] bit NOT NULL DEFAULT 0,
    [NotificationProcessedDate] datetime NULL,
    [EventGroupGuid] uniqueidentifier NULL,
    [NumberAttempts] int NOT NULL DEFAULT 0,
    [SuspendedFlag] int NOT NULL DEFAULT 0,
    [LastError] nvarchar(max) NULL
)
GO

CREATE TABLE [NotificationRecipient] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NotificationID] bigint NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [Url] nvarchar(255) NULL,
    [FileLocation] nvarchar(255) NULL,
    [Email] nvarchar(255) NULL,
    [Phone] nvarchar(50) NULL,
    [Sent] int NOT NULL DEFAULT 0
)
GO

CREATE TABLE [EventFieldAvailable] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EventTypeID] bigint NOT NULL DEFAULT 0,
    [TableName] nvarchar(100) NOT NULL DEFAULT '',
    [FieldName] nvarchar(100) NOT NULL DEFAULT '',
    [LastUpdated] datetime NULL,
    [LastUserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [EventFieldSetup] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [EventFieldID] bigint NOT NULL DEFAULT 0,
    [EventSetupID] bigint NOT NULL DEFAULT 0,
    [EventTypeID] bigint NOT NULL DEFAULT 0,
    [SenderReceiverID] bigint NOT NULL DEFAULT 0,
    [DebtorID] bigint NOT NULL DEFAULT 0,
    [OrderPosition] int NOT NULL DEFAULT 0,
    [IndentLevel] int NOT NULL DEFAULT 0,
    [Alias] nvarchar(100) NOT NULL DEFAULT '',
    [ExportFormat] nvarchar(100) NULL,
    [Attributes] nvarchar(max) NULL
)
GO


-- ================================================================ The database's own procedures and functions
-- Each written from what its callers in the code do with it; plain statements over the parameters.

-- The start of the shift a moment falls in (the shift's start time on the moment's day, or the day
-- before for a shift that runs over midnight and a moment before its start time); no row for an
-- unknown shift. ShiftReportingDate and ShiftStartDateOnly are that start's date.
CREATE FUNCTION [dbo].[GetCompletionShiftDetails] (@CompletionDate datetime, @ShiftID bigint)
RETURNS TABLE
AS
RETURN (
    SELECT [ShiftStartDateTime], CAST(CAST([ShiftStartDateTime] AS DATE) AS DATETIME) AS [ShiftReportingDate], CAST(CAST([ShiftStartDateTime] AS DATE) AS DATETIME) AS [ShiftStartDateOnly]
    FROM (SELECT DATEADD(minute, DATEPART(hour, [StartTime]) * 60 + DATEPART(minute, [StartTime]),
                         DATEADD(day, CASE WHEN [RunsOverMidnight] <> 0 AND DATEPART(hour, @CompletionDate) * 60 + DATEPART(minute, @CompletionDate) < DATEPART(hour, [StartTime]) * 60 + DATEPART(minute, [StartTime]) THEN -1 ELSE 0 END,
                                 CAST(CAST(@CompletionDate AS DATE) AS DATETIME))) AS [ShiftStartDateTime]
          FROM [Shift] WHERE [ID] = @ShiftID) AS [StartOfShift]
)
GO

-- The effective date of a debtor's price in force on @SearchDate for the pricing code and its 12
-- table IDs (as clsPricingEffectiveDate.GetPricingEffectiveDate finds it with every table searched).
CREATE FUNCTION [dbo].[GetDebtorPricingHeader] (@PricingCodeID bigint, @PricingTableID_1 bigint, @PricingTableID_2 bigint, @PricingTableID_3 bigint, @PricingTableID_4 bigint,
                                              @PricingTableID_5 bigint, @PricingTableID_6 bigint, @PricingTableID_7 bigint, @PricingTableID_8 bigint, @PricingTableID_9 bigint,
                                              @PricingTableID_10 bigint, @PricingTableID_11 bigint, @PricingTableID_12 bigint, @SearchDate datetime)
RETURNS TABLE
AS
RETURN (
    SELECT TOP 1 [PED].* FROM [PricingHeader] AS [PH] INNER JOIN [PricingEffectiveDate] AS [PED] ON [PED].[PricingHeaderID] = [PH].[ID]
    WHERE [PH].[PricingCodeID] = @PricingCodeID AND [PH].[PricingTableID_1] = @PricingTableID_1 AND [PH].[PricingTableID_2] = @PricingTableID_2
      AND [PH].[PricingTableID_3] = @PricingTableID_3 AND [PH].[PricingTableID_4] = @PricingTableID_4 AND [PH].[PricingTableID_5] = @PricingTableID_5
      AND [PH].[PricingTableID_6] = @PricingTableID_6 AND [PH].[PricingTableID_7] = @PricingTableID_7 AND [PH].[PricingTableID_8] = @PricingTableID_8
      AND [PH].[PricingTableID_9] = @PricingTableID_9 AND [PH].[PricingTableID_10] = @PricingTableID_10 AND [PH].[PricingTableID_11] = @PricingTableID_11
      AND [PH].[PricingTableID_12] = @PricingTableID_12
      AND [PED].[EffectiveDate] <= @SearchDate AND ([PED].[EndDate] IS NULL OR [PED].[EndDate] > @SearchDate) AND [PED].[Active] = 1
    ORDER BY [PED].[EffectiveDate] DESC, [PED].[ID] DESC
)
GO

-- The master batch at the top of a batch card's master batch (itself when it has none above it).
CREATE FUNCTION [dbo].[GetTopMostMasterBatch] (@BatchCardID bigint)
RETURNS bigint
AS
BEGIN
    RETURN ISNULL((SELECT CASE WHEN [MB].[TopMostMasterBatchID] > 0 THEN [MB].[TopMostMasterBatchID] ELSE [MB].[ID] END
                   FROM [VALLATRO_BatchCard] AS [BC] INNER JOIN [VALLATRO_MasterBatch] AS [MB] ON [MB].[ID] = [BC].[MasterBatchID] WHERE [BC].[ID] = @BatchCardID), 0)
END
GO

-- The depot a route starts from (@ToDepot 0) or ends at (@ToDepot 1): its first or last depot line.
CREATE FUNCTION [dbo].[GetRouteCodeDepotID] (@RouteHeaderID bigint, @ToDepot int)
RETURNS bigint
AS
BEGIN
    RETURN ISNULL((SELECT TOP 1 [ReferenceID] FROM [RouteLines] WHERE [RouteHeaderID] = @RouteHeaderID AND [RefType] = 3
                   ORDER BY CASE WHEN @ToDepot = 1 THEN -[Sequence] ELSE [Sequence] END, CASE WHEN @ToDepot = 1 THEN -[ID] ELSE [ID] END), 0)
END
GO

-- The fleet numbers and the registrations of a manifest's vehicle and of the fleet linked to it, comma-separated.
CREATE FUNCTION [dbo].[ConcatManifestFleet] (@ManifestID bigint)
RETURNS nvarchar(max)
AS
BEGIN
    RETURN ISNULL((SELECT STRING_AGG([F].[FleetNo], ', ') FROM [Fleet] AS [F]
                   WHERE [F].[ID] IN (SELECT [FleetID] FROM [TMS_Manifest] WHERE [ID] = @ManifestID UNION SELECT [FleetID] FROM [TMS_ManifestFleet] WHERE [ManifestID] = @ManifestID)), '')
END
GO

CREATE FUNCTION [dbo].[ConcatManifestRego] (@ManifestID bigint)
RETURNS nvarchar(max)
AS
BEGIN
    RETURN ISNULL((SELECT STRING_AGG([F].[RegistrationNo], ', ') FROM [Fleet] AS [F]
                   WHERE [F].[ID] IN (SELECT [FleetID] FROM [TMS_Manifest] WHERE [ID] = @ManifestID UNION SELECT [FleetID] FROM [TMS_ManifestFleet] WHERE [ManifestID] = @ManifestID)), '')
END
GO

-- The code and description of each client preference's value (DefaultID, a [Param] row), which
-- the preference listing shows; a DefaultID that names no row leaves both empty (listed as invalid).
CREATE PROCEDURE [dbo].[PopulateClientPrefDefaultDesc]
AS
UPDATE [ClientPreferences] SET [DefaultCode] = ISNULL((SELECT [Code] FROM [Param] WHERE [Param].[ID] = [ClientPreferences].[DefaultID]), ''),
                               [DefaultDesc] = ISNULL((SELECT [Description] FROM [Param] WHERE [Param].[ID] = [ClientPreferences].[DefaultID]), '')
-- A field whose value is a number (its CLIENT_PREFERENCES_FIELDS row names no list) holds the number itself.
UPDATE [ClientPreferences] SET [DefaultCode] = CAST([DefaultID] AS nvarchar(20)), [DefaultDesc] = ''
WHERE EXISTS (SELECT 1 FROM [Param] AS [F] WHERE [F].[Param] = 'CLIENT_PREFERENCES_FIELDS' AND [F].[Code] = [ClientPreferences].[FieldName]
              AND [F].[NumField1] = [ClientPreferences].[GroupNameID] AND ISNULL([F].[TextField1], '') = '')
GO

-- An e-mail log's status from its lines' (EMAILLOGDETAIL_STATUS by EnumEmailLogDetailStatus, the
-- header's EMAILLOG_STATUS by EnumEmailLogStatus): Fail when a line failed (3, 5, 10, 23);
-- Incomplete when every line has a bad address (24); Complete when every line is done (sent 1,
-- 2, completed 6, 21, cancelled 9, 22); In progress when some are; else Pending.
CREATE PROCEDURE [dbo].[UpdateEmailLogHeaderStatus] @EmailLogHeaderID bigint
AS
UPDATE [EmailLogHeader] SET [LastUpdated] = GETDATE(), [StatusID] = ISNULL((SELECT TOP 1 [ID] FROM [Param] WHERE [Param] = 'EMAILLOG_STATUS' AND [NumField1] =
    (SELECT CASE WHEN SUM(CASE WHEN [S].[NumField1] IN (3, 5, 10, 23) THEN 1 ELSE 0 END) > 0 THEN 4
                 WHEN COUNT(*) > 0 AND SUM(CASE WHEN [S].[NumField1] = 24 THEN 1 ELSE 0 END) = COUNT(*) THEN 5
                 WHEN COUNT(*) > 0 AND SUM(CASE WHEN [S].[NumField1] IN (1, 2, 6, 9, 21, 22) THEN 1 ELSE 0 END) = COUNT(*) THEN 3
                 WHEN SUM(CASE WHEN [S].[NumField1] IN (1, 2, 6, 9, 21, 22) THEN 1 ELSE 0 END) > 0 THEN 2
                 ELSE 1 END
     FROM [EmailLogLines] AS [L] LEFT JOIN [Param] AS [S] ON [S].[ID] = [L].[StatusID] WHERE [L].[HeaderID] = @EmailLogHeaderID)), [StatusID])
WHERE [ID] = @EmailLogHeaderID
GO

CREATE PROCEDURE [dbo].[UpdateEmailLogHeaderStatus_ByLineID] @EmailLogLineID bigint
AS
DECLARE @EmailLogHeaderID bigint
SELECT @EmailLogHeaderID = [HeaderID] FROM [EmailLogLines] WHERE [ID] = @EmailLogLineID
EXEC [dbo].[UpdateEmailLogHeaderStatus] @EmailLogHeaderID
GO

-- A sender/receiver made from a new debtor: its number, name, contact and delivery address.
CREATE PROCEDURE [dbo].[CreateSendRecvFromDebtor] @DebtorID bigint
AS
INSERT INTO [SenderReceiver] ([Code], [Name], [ContactPerson], [AddressID], [DebtorID], [DebtorDefault], [Active], [DateCreated])
SELECT [DebtorNo], [DebtorName], [OperationalContactPerson], [OperationalAddressID], [ID], 1, 1, GETDATE() FROM [Debtor] WHERE [ID] = @DebtorID
GO

-- The batch cards under a master batch, top cards first, each with its depth below them: one row
-- of two comma-separated lists that line up by position (empty when there are none).
CREATE PROCEDURE [dbo].[VALLATRO_MasterBatchGetSubBatches] @MasterBatchID bigint
AS
WITH [Cards] ([ID], [Depth]) AS (
    SELECT [ID], 0 FROM [VALLATRO_BatchCard] WHERE [MasterBatchID] = @MasterBatchID AND [ParentBatchCardID] = 0
    UNION ALL
    SELECT [BC].[ID], [Cards].[Depth] + 1 FROM [VALLATRO_BatchCard] AS [BC] INNER JOIN [Cards] ON [BC].[ParentBatchCardID] = [Cards].[ID]
)
SELECT ISNULL(STRING_AGG(CAST([ID] AS nvarchar(20)), ','), '') AS [BatchCardIDs], ISNULL(STRING_AGG(CAST([Depth] AS nvarchar(20)), ','), '') AS [Depths] FROM [Cards]
GO

-- Each line of a stocktake that has counts takes their total as its count.
CREATE PROCEDURE [dbo].[SummariseCountLines] @StocktakeID bigint
AS
UPDATE [StocktakeLine] SET [CountQty] = (SELECT SUM([CountQty]) FROM [StocktakeLineCount] WHERE [StocktakeLineCount].[StocktakeLineID] = [StocktakeLine].[ID])
WHERE [StocktakeID] = @StocktakeID AND EXISTS (SELECT 1 FROM [StocktakeLineCount] WHERE [StocktakeLineCount].[StocktakeLineID] = [StocktakeLine].[ID])
GO

-- A consignment delivered: its manifest lines not yet delivered or completed become Delivered
-- (TRACKING_STATUS 6), and the consignment itself (CONSIGN_OPER_STATUS 5).
CREATE PROCEDURE [dbo].[DeliverConsignment] @ConsignmentID bigint
AS
UPDATE [TMS_ManifestLine] SET [LineStatusID] = (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] = 6), [LastMovementDate] = GETDATE()
WHERE [ConsignmentID] = @ConsignmentID AND [LineStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] IN (6, 7))
UPDATE [TMS_Consignment] SET [PhysicalStatusID] = (SELECT [ID] FROM [Param] WHERE [Param] = 'CONSIGN_OPER_STATUS' AND [NumField1] = 5), [LastUpdated] = GETDATE()
WHERE [ID] = @ConsignmentID
GO

-- A stock order that a handheld receipt starts: principal, warehouse, reference, the user,
-- customer reference and instructions; entered (STOCK_ORDER_STATUS and STOCK_ORDER_FIN_STATUS 1,
-- as clsCustomerOrder's transfer stock order starts). The caller reads its ID as the
-- connection's identity.
CREATE PROCEDURE [dbo].[InsertStockOrder] @PrincipalID bigint, @WarehouseID bigint, @Reference nvarchar(255), @UserID bigint, @CustomerReference nvarchar(255), @Instructions nvarchar(max)
AS
INSERT INTO [StockOrder] ([PrincipalID], [WarehouseID], [Reference], [EnteredByID], [LastUserID], [CustomerReference], [Instructions], [OrderDate], [DateEntered], [LastUpdated],
                          [StatusID], [FinancialStatusID])
VALUES (@PrincipalID, @WarehouseID, ISNULL(@Reference, ''), @UserID, @UserID, ISNULL(@CustomerReference, ''), ISNULL(@Instructions, ''), GETDATE(), GETDATE(), GETDATE(),
        ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'STOCK_ORDER_STATUS' AND [NumField1] = 1), 0), ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'STOCK_ORDER_FIN_STATUS' AND [NumField1] = 1), 0))
GO

-- The consignment photos handheld devices sent, in the order they came.
CREATE PROCEDURE [dbo].[PDA_ConsignmentPhotos_GetPhotoQueue]
AS
SELECT * FROM [PDA_ConsignmentPhotoQueue] ORDER BY [ID]
GO

-- A manifest's lines numbered 1, 2, .. (OrderPosition) by delivery run, drop sequence and code of
-- the receiver, consignment number and item number, as clsTMS_Manifest.ResequenceManifestConsignments orders them.
CREATE PROCEDURE [dbo].[ReorderManifestLinesDG] @ManifestID bigint
AS
UPDATE [TMS_ManifestLine] SET [LastMovementDate] = GETDATE(), [OrderPosition] = (
    SELECT [Position] FROM (
        SELECT [ML].[ID], ROW_NUMBER() OVER (ORDER BY ISNULL([REC].[DeliveryRunID], 0), ISNULL([REC].[DropSequence], 0), ISNULL([REC].[Code], ''),
                                                      ISNULL([CN].[Consignment_Number], ''), ISNULL([CNIL].[ItemNo], 0), [ML].[ID]) AS [Position]
        FROM [TMS_ManifestLine] AS [ML]
        LEFT JOIN [TMS_CNItemLine] AS [CNIL] ON [CNIL].[ID] = [ML].[CNItemLineID]
        LEFT JOIN [TMS_ConsignmentLine] AS [CNL] ON [CNL].[ID] = [CNIL].[ConsignmentLineID]
        LEFT JOIN [TMS_Consignment] AS [CN] ON [CN].[ID] = [CNL].[ConsignmentID]
        LEFT JOIN [SenderReceiver] AS [REC] ON [REC].[ID] = [CN].[ReceiverID]
        WHERE [ML].[ManifestID] = @ManifestID) AS [Sequence]
    WHERE [Sequence].[ID] = [TMS_ManifestLine].[ID])
WHERE [ManifestID] = @ManifestID
GO

-- A new price range [@StartDate, @EndDate) of a pricing header (no end date: open) against the
-- header's ranges already there (each in force from EffectiveDate up to, not on, EndDate), as
-- clsPricing's multiple-range save calls them in this order: a range spanning the new one is
-- split, its part after the new range copied with its quantity breaks; ranges running into the
-- new one end at its start, ranges running out of it start at its end; ranges inside it go.
CREATE FUNCTION [dbo].[Pricing_MultiRanges_Exist] (@PricingHeaderID bigint, @StartDate datetime, @EndDate datetime)
RETURNS bigint
AS
BEGIN
    RETURN ISNULL((SELECT TOP 1 [ID] FROM [PricingEffectiveDate] WHERE [PricingHeaderID] = @PricingHeaderID
                   AND (@EndDate IS NULL OR [EffectiveDate] < @EndDate) AND ([EndDate] IS NULL OR [EndDate] > @StartDate) ORDER BY [ID]), 0)
END
GO

CREATE PROCEDURE [dbo].[Pricing_MultiRanges_Create2ndRecordFromExisting] @PricingHeaderID bigint, @StartDate datetime, @EndDate datetime
AS
DECLARE @SpanningID bigint
DECLARE @SecondID bigint
SELECT @SpanningID = [ID] FROM [PricingEffectiveDate] WHERE [PricingHeaderID] = @PricingHeaderID AND @EndDate IS NOT NULL
    AND [EffectiveDate] < @StartDate AND ([EndDate] IS NULL OR [EndDate] > @EndDate)
IF @SpanningID IS NOT NULL
BEGIN
    INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [EndDate], [ReviewDate], [FixedValue], [MinimumValue], [Active], [Notes], [CreatedByID], [DateCreated],
                                        [UpdatedByID], [DateUpdated], [SupplierID], [ClaimAmount], [MaximumQtyTypeEnum], [MaximumQty], [Comments])
    SELECT [PricingHeaderID], @EndDate, [EndDate], [ReviewDate], [FixedValue], [MinimumValue], [Active], [Notes], [CreatedByID], GETDATE(),
           [UpdatedByID], GETDATE(), [SupplierID], [ClaimAmount], [MaximumQtyTypeEnum], [MaximumQty], [Comments]
    FROM [PricingEffectiveDate] WHERE [ID] = @SpanningID
    SET @SecondID = SCOPE_IDENTITY()
    INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [FixedValue], [ValuePerUnit])
    SELECT @SecondID, [QtyFrom], [QtyTo], [FixedValue], [ValuePerUnit] FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = @SpanningID
END
GO

CREATE PROCEDURE [dbo].[Pricing_MultiRanges_UpdateExistingStartAndEndDate] @PricingHeaderID bigint, @StartDate datetime, @EndDate datetime
AS
UPDATE [PricingEffectiveDate] SET [EndDate] = @StartDate, [DateUpdated] = GETDATE()
WHERE [PricingHeaderID] = @PricingHeaderID AND [EffectiveDate] < @StartDate AND ([EndDate] IS NULL OR [EndDate] > @StartDate)
UPDATE [PricingEffectiveDate] SET [EffectiveDate] = @EndDate, [DateUpdated] = GETDATE()
WHERE [PricingHeaderID] = @PricingHeaderID AND @EndDate IS NOT NULL AND [EffectiveDate] >= @StartDate AND [EffectiveDate] < @EndDate AND ([EndDate] IS NULL OR [EndDate] > @EndDate)
GO

CREATE PROCEDURE [dbo].[Pricing_MultiRanges_DeleteOverlaping] @PricingHeaderID bigint, @StartDate datetime, @EndDate datetime
AS
DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] IN (SELECT [ID] FROM [PricingEffectiveDate] WHERE [PricingHeaderID] = @PricingHeaderID
    AND [EffectiveDate] >= @StartDate AND (@EndDate IS NULL OR ([EndDate] IS NOT NULL AND [EndDate] <= @EndDate)))
DELETE FROM [PricingEffectiveDate] WHERE [PricingHeaderID] = @PricingHeaderID
    AND [EffectiveDate] >= @StartDate AND (@EndDate IS NULL OR ([EndDate] IS NOT NULL AND [EndDate] <= @EndDate))
GO

-- The answers a handheld gave to the receipt questions of a stock order, in their order.
CREATE PROCEDURE [dbo].[GetServerStockOrderAnswers] @StockOrderID bigint
AS
SELECT * FROM [ServerStockOrderAnswer] WHERE [StockOrderID] = @StockOrderID ORDER BY [StockOrderLineID], [DisplayOrder], [ID]
GO

-- ---------------------------------------------------------------- A customer order picked on a handheld (the server's queue, clsServerQueue)
-- The order's stock is committed per batch ([WMS_ProdWHBatch].[CommittedQty], the larger of its
-- shipped and ordered stock quantity) and reserved per stock row ([WMS_ProdWHBatchBin].[ReservedQty],
-- its shipped stock quantity): in each batch line's own row, or, once picked to the order's
-- dispatch bin, in that bin's row of the same stock; as clsCustomerOrderBatchDetail's
-- GetSQL_RollbackCommitmentsBatch / GetSQL_ReApplyCommitmentsBatch / GetSQL_RollbackReservations
-- take them off and put them back. Quantities in stock units are the line's unit times its
-- [ProdAltUOM].[ConversionQty].

-- The order's commitments and reservations taken off, before its batch lines are saved again.
CREATE PROCEDURE [dbo].[RollbackCustOrder] @CustomerOrderID bigint
AS
DECLARE @WasPicked int
DECLARE @DispatchBinID bigint
SELECT @WasPicked = ISNULL([WasPicked], 0) FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID
SELECT @DispatchBinID = ISNULL([DispatchBinID], 0) FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID
UPDATE [WMS_ProdWHBatch] SET [CommittedQty] = [CommittedQty] - [Lines].[SOHQuantity]
FROM [WMS_ProdWHBatch] INNER JOIN (
    SELECT SUM(CASE WHEN [D].[SOHQtyShipped] > [D].[SOHQtyOrdered] THEN [D].[SOHQtyShipped] ELSE [D].[SOHQtyOrdered] END) AS [SOHQuantity],
           CASE WHEN [Batch].[ID] IS NOT NULL THEN [Batch].[ID] ELSE [D].[SerialBatchID] END AS [BatchID]
    FROM [CustomerOrderBatchDetail] AS [D]
    LEFT JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
    LEFT JOIN [WMS_ProdWHBatch] AS [Batch] ON [Batch].[ProductID] = [Bin].[ProductID] AND [Batch].[PrincipalID] = [Bin].[PrincipalID] AND [Batch].[WarehouseID] = [Bin].[WarehouseID]
        AND [Batch].[Serial_Batch] = [Bin].[Serial_Batch] AND [Batch].[GradeID] = [Bin].[GradeID]
        AND ([Batch].[UseByDate] = [Bin].[UseByDate] OR ([Batch].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
        AND ([Batch].[MfgDate] = [Bin].[MfgDate] OR ([Batch].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL))
    WHERE [D].[CustomerOrderID] = @CustomerOrderID
    GROUP BY [D].[SerialBatchID], [Batch].[ID]) AS [Lines] ON [Lines].[BatchID] = [WMS_ProdWHBatch].[ID]
IF @WasPicked = 1 AND @DispatchBinID > 0
    UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] - [Lines].[SOHQuantity]
    FROM [WMS_ProdWHBatchBin] INNER JOIN (
        SELECT SUM([D].[SOHQtyShipped]) AS [SOHQuantity], [Bin].[ProductID], [Bin].[Serial_Batch], [Bin].[GradeID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
        FROM [CustomerOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
        WHERE [D].[CustomerOrderID] = @CustomerOrderID
        GROUP BY [Bin].[ProductID], [Bin].[Serial_Batch], [Bin].[GradeID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]) AS [Lines]
    ON [Lines].[ProductID] = [WMS_ProdWHBatchBin].[ProductID] AND [Lines].[Serial_Batch] = [WMS_ProdWHBatchBin].[Serial_Batch] AND [Lines].[GradeID] = [WMS_ProdWHBatchBin].[GradeID]
        AND ([Lines].[UseByDate] = [WMS_ProdWHBatchBin].[UseByDate] OR ([Lines].[UseByDate] IS NULL AND [WMS_ProdWHBatchBin].[UseByDate] IS NULL))
        AND ([Lines].[MfgDate] = [WMS_ProdWHBatchBin].[MfgDate] OR ([Lines].[MfgDate] IS NULL AND [WMS_ProdWHBatchBin].[MfgDate] IS NULL))
        AND [Lines].[StockNotesID] = [WMS_ProdWHBatchBin].[StockNotesID]
    WHERE [WMS_ProdWHBatchBin].[BinLocationID] = @DispatchBinID AND [WMS_ProdWHBatchBin].[BinLocationID] <> -99
ELSE
    UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] - [Lines].[SOHQuantity]
    FROM [WMS_ProdWHBatchBin] INNER JOIN (
        SELECT SUM([SOHQtyShipped]) AS [SOHQuantity], [ProdWHBatchBinID] FROM [CustomerOrderBatchDetail]
        WHERE [CustomerOrderID] = @CustomerOrderID AND [ProdWHBatchBinID] > 0 GROUP BY [ProdWHBatchBinID]) AS [Lines] ON [Lines].[ProdWHBatchBinID] = [WMS_ProdWHBatchBin].[ID]
    WHERE [WMS_ProdWHBatchBin].[BinLocationID] <> -99
GO

-- The order's commitments put back from its batch lines as they now stand.
CREATE PROCEDURE [dbo].[UpdateCustOrdCommitments] @CustomerOrderID bigint
AS
UPDATE [WMS_ProdWHBatch] SET [CommittedQty] = [CommittedQty] + [Lines].[SOHQuantity]
FROM [WMS_ProdWHBatch] INNER JOIN (
    SELECT SUM(CASE WHEN [D].[SOHQtyShipped] > [D].[SOHQtyOrdered] THEN [D].[SOHQtyShipped] ELSE [D].[SOHQtyOrdered] END) AS [SOHQuantity],
           CASE WHEN [Batch].[ID] IS NOT NULL THEN [Batch].[ID] ELSE [D].[SerialBatchID] END AS [BatchID]
    FROM [CustomerOrderBatchDetail] AS [D]
    LEFT JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
    LEFT JOIN [WMS_ProdWHBatch] AS [Batch] ON [Batch].[ProductID] = [Bin].[ProductID] AND [Batch].[PrincipalID] = [Bin].[PrincipalID] AND [Batch].[WarehouseID] = [Bin].[WarehouseID]
        AND [Batch].[Serial_Batch] = [Bin].[Serial_Batch] AND [Batch].[GradeID] = [Bin].[GradeID]
        AND ([Batch].[UseByDate] = [Bin].[UseByDate] OR ([Batch].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
        AND ([Batch].[MfgDate] = [Bin].[MfgDate] OR ([Batch].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL))
    WHERE [D].[CustomerOrderID] = @CustomerOrderID
    GROUP BY [D].[SerialBatchID], [Batch].[ID]) AS [Lines] ON [Lines].[BatchID] = [WMS_ProdWHBatch].[ID]
GO

-- One picked batch line of the order, in the arguments' order (clsServerQueue): its stock row
-- (the order's principal and warehouse, the bin, batch, grade, dates and stock notes), quantities
-- in the line's unit and in stock units; an unpicked line of the same batch and grade gives way
-- to it. The order line's shipped quantity adds it.
CREATE PROCEDURE [dbo].[SaveCustOrdBatchLine] @CustomerOrderID bigint, @CustomerOrderLineID bigint, @SerialBatch nvarchar(255), @QtyOrdered decimal(18,6),
    @QtyShipped decimal(18,6), @QtyPicked decimal(18,6), @PickedFlag int, @BinLocationID bigint, @GradeID bigint, @UseByDate datetime, @MfgDate datetime,
    @PackageID bigint, @ScannedFlag int, @PickUOMPickedQty decimal(18,6), @PickUOMShippedQty decimal(18,6), @PickProdAltUOMID bigint, @ProductID bigint,
    @NotesID bigint = 0, @StockNotes nvarchar(max) = NULL, @LabelPrintCount int = 0
AS
DECLARE @PrincipalID bigint
DECLARE @WarehouseID bigint
DECLARE @Conversion float
DECLARE @BatchBinID bigint
DECLARE @BatchID bigint
SELECT @PrincipalID = [PrincipalID] FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID
SELECT @WarehouseID = [WarehouseID] FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID
IF ISNULL(@ProductID, 0) = 0
    SELECT @ProductID = [ProductID] FROM [CustomerOrderLine] WHERE [ID] = @CustomerOrderLineID
SET @Conversion = ISNULL((SELECT [ProdAltUOM].[ConversionQty] FROM [CustomerOrderLine] INNER JOIN [ProdAltUOM] ON [ProdAltUOM].[ID] = [CustomerOrderLine].[ProductUOMID]
                          WHERE [CustomerOrderLine].[ID] = @CustomerOrderLineID AND [ProdAltUOM].[ConversionQty] <> 0), 1)
SELECT @BatchBinID = [ID] FROM [WMS_ProdWHBatchBin] WHERE [PrincipalID] = @PrincipalID AND [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID
    AND [BinLocationID] = @BinLocationID AND [Serial_Batch] = ISNULL(@SerialBatch, '') AND [GradeID] = ISNULL(@GradeID, 0) AND [StockNotesID] = ISNULL(@NotesID, 0)
    AND ([UseByDate] = @UseByDate OR ([UseByDate] IS NULL AND @UseByDate IS NULL)) AND ([MfgDate] = @MfgDate OR ([MfgDate] IS NULL AND @MfgDate IS NULL))
SELECT @BatchID = [ID] FROM [WMS_ProdWHBatch] WHERE [PrincipalID] = @PrincipalID AND [ProductID] = @ProductID AND [WarehouseID] = @WarehouseID
    AND [Serial_Batch] = ISNULL(@SerialBatch, '') AND [GradeID] = ISNULL(@GradeID, 0)
    AND ([UseByDate] = @UseByDate OR ([UseByDate] IS NULL AND @UseByDate IS NULL)) AND ([MfgDate] = @MfgDate OR ([MfgDate] IS NULL AND @MfgDate IS NULL))
DELETE FROM [CustomerOrderBatchDetail] WHERE [CustomerOrderLineID] = @CustomerOrderLineID AND [QtyShipped] = 0 AND [QtyPicked] = 0
    AND [SerialBatch] = ISNULL(@SerialBatch, '') AND [GradeID] = ISNULL(@GradeID, 0)
INSERT INTO [CustomerOrderBatchDetail] ([CustomerOrderID], [CustomerOrderLineID], [ProductID], [ProdWHBatchBinID], [SerialBatchID], [SerialBatch], [GradeID], [UseByDate], [MfgDate],
    [QtyOrdered], [QtyPicked], [QtyShipped], [SOHQtyOrdered], [SOHQtyShipped], [PackageID], [PickedFlag], [ScannedFlag], [PickProdAltUOMID], [PickUOMPickedQty], [PickUOMShippedQty])
VALUES (@CustomerOrderID, @CustomerOrderLineID, @ProductID, ISNULL(@BatchBinID, 0), ISNULL(@BatchID, 0), ISNULL(@SerialBatch, ''), ISNULL(@GradeID, 0), @UseByDate, @MfgDate,
    @QtyOrdered, @QtyPicked, @QtyShipped, @QtyOrdered * @Conversion, @QtyShipped * @Conversion, ISNULL(@PackageID, 0), ISNULL(@PickedFlag, 0), ISNULL(@ScannedFlag, 0),
    ISNULL(@PickProdAltUOMID, 0), ISNULL(@PickUOMPickedQty, 0), ISNULL(@PickUOMShippedQty, 0))
UPDATE [CustomerOrderLine] SET [QtyShipped] = [QtyShipped] + @QtyShipped WHERE [ID] = @CustomerOrderLineID
GO

-- Stock a handheld picked from another bin than the one it stood in: @Qty (the line's unit) of the
-- batch moved from its row in @FromBinLocationID to its row in @ToBinLocationID (made when the bin
-- holds none), with the two movement transactions (StockTransType.STOCKMOVEMENT, 3).
CREATE PROCEDURE [dbo].[PickCustOrderkMoveStock] @CustomerOrderLineID bigint, @FromBinLocationID bigint, @Qty decimal(18,6), @SerialBatch nvarchar(255), @GradeID bigint,
    @UseByDate datetime, @MfgDate datetime, @ToBinLocationID bigint, @UserID bigint, @ProductID bigint = 0
AS
DECLARE @CustomerOrderID bigint
DECLARE @FromID bigint
DECLARE @ToID bigint
DECLARE @Conversion float
DECLARE @SOHQty decimal(18,6)
SELECT @CustomerOrderID = [CustomerOrderID] FROM [CustomerOrderLine] WHERE [ID] = @CustomerOrderLineID
IF ISNULL(@ProductID, 0) = 0
    SELECT @ProductID = [ProductID] FROM [CustomerOrderLine] WHERE [ID] = @CustomerOrderLineID
SET @Conversion = ISNULL((SELECT [ProdAltUOM].[ConversionQty] FROM [CustomerOrderLine] INNER JOIN [ProdAltUOM] ON [ProdAltUOM].[ID] = [CustomerOrderLine].[ProductUOMID]
                          WHERE [CustomerOrderLine].[ID] = @CustomerOrderLineID AND [ProdAltUOM].[ConversionQty] <> 0), 1)
SET @SOHQty = @Qty * @Conversion
SELECT @FromID = MIN([Bin].[ID]) FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [CustomerOrder] AS [CO] ON [CO].[ID] = @CustomerOrderID
WHERE [Bin].[PrincipalID] = [CO].[PrincipalID] AND [Bin].[WarehouseID] = [CO].[WarehouseID] AND [Bin].[ProductID] = @ProductID AND [Bin].[BinLocationID] = @FromBinLocationID
    AND [Bin].[Serial_Batch] = ISNULL(@SerialBatch, '') AND [Bin].[GradeID] = ISNULL(@GradeID, 0)
    AND ([Bin].[UseByDate] = @UseByDate OR ([Bin].[UseByDate] IS NULL AND @UseByDate IS NULL)) AND ([Bin].[MfgDate] = @MfgDate OR ([Bin].[MfgDate] IS NULL AND @MfgDate IS NULL))
IF NOT EXISTS (SELECT 1 FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [WMS_ProdWHBatchBin] AS [Source] ON [Source].[ID] = @FromID
               WHERE [Bin].[BinLocationID] = @ToBinLocationID AND [Bin].[PrincipalID] = [Source].[PrincipalID] AND [Bin].[WarehouseID] = [Source].[WarehouseID]
                 AND [Bin].[ProductID] = [Source].[ProductID] AND [Bin].[Serial_Batch] = [Source].[Serial_Batch] AND [Bin].[GradeID] = [Source].[GradeID] AND [Bin].[StockNotesID] = [Source].[StockNotesID]
                 AND ([Bin].[UseByDate] = [Source].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [Source].[UseByDate] IS NULL))
                 AND ([Bin].[MfgDate] = [Source].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [Source].[MfgDate] IS NULL)))
    INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [GradeID], [Serial_Batch], [UseByDate], [MfgDate], [StockNotesID])
    SELECT [PrincipalID], [ProductID], [WarehouseID], @ToBinLocationID, [GradeID], [Serial_Batch], [UseByDate], [MfgDate], [StockNotesID] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @FromID
SELECT @ToID = MIN([Bin].[ID]) FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [WMS_ProdWHBatchBin] AS [Source] ON [Source].[ID] = @FromID
WHERE [Bin].[BinLocationID] = @ToBinLocationID AND [Bin].[PrincipalID] = [Source].[PrincipalID] AND [Bin].[WarehouseID] = [Source].[WarehouseID]
    AND [Bin].[ProductID] = [Source].[ProductID] AND [Bin].[Serial_Batch] = [Source].[Serial_Batch] AND [Bin].[GradeID] = [Source].[GradeID] AND [Bin].[StockNotesID] = [Source].[StockNotesID]
    AND ([Bin].[UseByDate] = [Source].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [Source].[UseByDate] IS NULL))
    AND ([Bin].[MfgDate] = [Source].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [Source].[MfgDate] IS NULL))
UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] - @SOHQty, [LastMovement] = GETDATE() WHERE [ID] = @FromID
UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] + @SOHQty, [LastMovement] = GETDATE() WHERE [ID] = @ToID
INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [GradeID], [Qty], [TransactionQty], [TransactionDate], [TransactionType],
    [DocumentDate], [ReferenceID], [ReferenceDetailLineID], [Reference], [UserID], [UOMID], [UseByDate], [MfgDate], [StockNotesID])
SELECT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], [Bin].[BinLocationID], [Bin].[Serial_Batch], [Bin].[GradeID],
    CASE WHEN [Bin].[ID] = @FromID THEN -@SOHQty ELSE @SOHQty END, CASE WHEN [Bin].[ID] = @FromID THEN -@Qty ELSE @Qty END, GETDATE(), 3,
    GETDATE(), @CustomerOrderID, @CustomerOrderLineID, [CO].[OrderNo], @UserID, [COL].[ProductUOMID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [CustomerOrderLine] AS [COL] ON [COL].[ID] = @CustomerOrderLineID INNER JOIN [CustomerOrder] AS [CO] ON [CO].[ID] = @CustomerOrderID
WHERE [Bin].[ID] IN (@FromID, @ToID)
GO

-- The order picked: the stock of its batch lines moved from their rows into the order's dispatch
-- bin (rows made there when missing, with the movement transactions) and reserved there, or, with
-- no dispatch bin, reserved in their own rows; the order marked picked by the user. The last
-- argument (the queue always passes 0) is not used: no caller says what it stands for.
CREATE PROCEDURE [dbo].[PickCustOrder] @CustomerOrderID bigint, @UserID bigint, @Option int = 0
AS
DECLARE @DispatchBinID bigint
SELECT @DispatchBinID = ISNULL([DispatchBinID], 0) FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID
IF @DispatchBinID > 0
BEGIN
    INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [GradeID], [Serial_Batch], [UseByDate], [MfgDate], [StockNotesID])
    SELECT DISTINCT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], @DispatchBinID, [Bin].[GradeID], [Bin].[Serial_Batch], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
    FROM [CustomerOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
    WHERE [D].[CustomerOrderID] = @CustomerOrderID AND [D].[SOHQtyShipped] <> 0 AND NOT EXISTS (
        SELECT 1 FROM [WMS_ProdWHBatchBin] AS [Dsp] WHERE [Dsp].[BinLocationID] = @DispatchBinID AND [Dsp].[PrincipalID] = [Bin].[PrincipalID] AND [Dsp].[WarehouseID] = [Bin].[WarehouseID]
            AND [Dsp].[ProductID] = [Bin].[ProductID] AND [Dsp].[Serial_Batch] = [Bin].[Serial_Batch] AND [Dsp].[GradeID] = [Bin].[GradeID] AND [Dsp].[StockNotesID] = [Bin].[StockNotesID]
            AND ([Dsp].[UseByDate] = [Bin].[UseByDate] OR ([Dsp].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
            AND ([Dsp].[MfgDate] = [Bin].[MfgDate] OR ([Dsp].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL)))
    INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [GradeID], [Qty], [TransactionQty], [TransactionDate], [TransactionType],
        [DocumentDate], [ReferenceID], [ReferenceDetailLineID], [Reference], [UserID], [UOMID], [UseByDate], [MfgDate], [StockNotesID], [PackageID])
    SELECT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], [Moves].[BinLocationID], [Bin].[Serial_Batch], [Bin].[GradeID], [Moves].[Sign] * [D].[SOHQtyShipped],
        [Moves].[Sign] * [D].[QtyShipped], GETDATE(), 3, GETDATE(), @CustomerOrderID, [D].[CustomerOrderLineID], [CO].[OrderNo], @UserID, [COL].[ProductUOMID],
        [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID], [D].[PackageID]
    FROM [CustomerOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
    INNER JOIN [CustomerOrder] AS [CO] ON [CO].[ID] = [D].[CustomerOrderID] INNER JOIN [CustomerOrderLine] AS [COL] ON [COL].[ID] = [D].[CustomerOrderLineID]
    INNER JOIN (SELECT -1 AS [Sign], [ID], [BinLocationID] FROM [WMS_ProdWHBatchBin] UNION ALL SELECT 1, [ID], @DispatchBinID FROM [WMS_ProdWHBatchBin]) AS [Moves] ON [Moves].[ID] = [Bin].[ID]
    WHERE [D].[CustomerOrderID] = @CustomerOrderID AND [D].[SOHQtyShipped] <> 0 AND [Bin].[BinLocationID] <> @DispatchBinID
    UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] - [Lines].[SOHQuantity], [LastMovement] = GETDATE()
    FROM [WMS_ProdWHBatchBin] INNER JOIN (
        SELECT SUM([SOHQtyShipped]) AS [SOHQuantity], [ProdWHBatchBinID] FROM [CustomerOrderBatchDetail]
        WHERE [CustomerOrderID] = @CustomerOrderID GROUP BY [ProdWHBatchBinID]) AS [Lines] ON [Lines].[ProdWHBatchBinID] = [WMS_ProdWHBatchBin].[ID]
    WHERE [WMS_ProdWHBatchBin].[BinLocationID] <> @DispatchBinID
    UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] + [Lines].[MovedQuantity], [ReservedQty] = [ReservedQty] + [Lines].[SOHQuantity], [LastMovement] = GETDATE()
    FROM [WMS_ProdWHBatchBin] INNER JOIN (
        SELECT SUM([D].[SOHQtyShipped]) AS [SOHQuantity], SUM(CASE WHEN [Bin].[BinLocationID] <> @DispatchBinID THEN [D].[SOHQtyShipped] ELSE 0 END) AS [MovedQuantity],
               [Bin].[PrincipalID], [Bin].[WarehouseID], [Bin].[ProductID], [Bin].[Serial_Batch], [Bin].[GradeID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
        FROM [CustomerOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
        WHERE [D].[CustomerOrderID] = @CustomerOrderID
        GROUP BY [Bin].[PrincipalID], [Bin].[WarehouseID], [Bin].[ProductID], [Bin].[Serial_Batch], [Bin].[GradeID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]) AS [Lines]
    ON [Lines].[PrincipalID] = [WMS_ProdWHBatchBin].[PrincipalID] AND [Lines].[WarehouseID] = [WMS_ProdWHBatchBin].[WarehouseID] AND [Lines].[ProductID] = [WMS_ProdWHBatchBin].[ProductID]
        AND [Lines].[Serial_Batch] = [WMS_ProdWHBatchBin].[Serial_Batch] AND [Lines].[GradeID] = [WMS_ProdWHBatchBin].[GradeID] AND [Lines].[StockNotesID] = [WMS_ProdWHBatchBin].[StockNotesID]
        AND ([Lines].[UseByDate] = [WMS_ProdWHBatchBin].[UseByDate] OR ([Lines].[UseByDate] IS NULL AND [WMS_ProdWHBatchBin].[UseByDate] IS NULL))
        AND ([Lines].[MfgDate] = [WMS_ProdWHBatchBin].[MfgDate] OR ([Lines].[MfgDate] IS NULL AND [WMS_ProdWHBatchBin].[MfgDate] IS NULL))
    WHERE [WMS_ProdWHBatchBin].[BinLocationID] = @DispatchBinID
END
ELSE
    UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] + [Lines].[SOHQuantity]
    FROM [WMS_ProdWHBatchBin] INNER JOIN (
        SELECT SUM([SOHQtyShipped]) AS [SOHQuantity], [ProdWHBatchBinID] FROM [CustomerOrderBatchDetail]
        WHERE [CustomerOrderID] = @CustomerOrderID AND [ProdWHBatchBinID] > 0 GROUP BY [ProdWHBatchBinID]) AS [Lines] ON [Lines].[ProdWHBatchBinID] = [WMS_ProdWHBatchBin].[ID]
    WHERE [WMS_ProdWHBatchBin].[BinLocationID] <> -99
UPDATE [CustomerOrder] SET [WasPicked] = 1, [PickedByUserID] = @UserID, [LastUpdated] = GETDATE() WHERE [ID] = @CustomerOrderID
GO

-- ---------------------------------------------------------------- A stock order received on a handheld (the server's queue, clsServerQueue.ProcessReceipt)
-- A stock order's outstanding stock (each line's SOHQtyOrdered less its SOHQtyReceived) stands on
-- order in [WMS_ProdWH].[OnOrderQty] of its principal and warehouse while the order waits as the
-- handheld booked it (STOCK_ORDER_STATUS 4, which the queue sets before ReApplyStockOrderOnOrder).
-- Quantities in stock units are the line's unit times its [ProdAltUOM].[ConversionQty].

-- The order's stock put on order from its lines as they now stand.
CREATE PROCEDURE [dbo].[ReApplyStockOrderOnOrder] @StockOrderID bigint
AS
UPDATE [WMS_ProdWH] SET [OnOrderQty] = [OnOrderQty] + [Lines].[SOHQuantity]
FROM [WMS_ProdWH] INNER JOIN (
    SELECT SUM(CASE WHEN [SOL].[SOHQtyOrdered] > [SOL].[SOHQtyReceived] THEN [SOL].[SOHQtyOrdered] - [SOL].[SOHQtyReceived] ELSE 0 END) AS [SOHQuantity],
           [SOL].[ProductID], [SO].[PrincipalID], [SO].[WarehouseID]
    FROM [StockOrderLine] AS [SOL] INNER JOIN [StockOrder] AS [SO] ON [SO].[ID] = [SOL].[StockOrderID]
    WHERE [SOL].[StockOrderID] = @StockOrderID AND [SOL].[ProductID] > 0
    GROUP BY [SOL].[ProductID], [SO].[PrincipalID], [SO].[WarehouseID]) AS [Lines]
ON [Lines].[ProductID] = [WMS_ProdWH].[ProductID] AND [Lines].[PrincipalID] = [WMS_ProdWH].[PrincipalID] AND [Lines].[WarehouseID] = [WMS_ProdWH].[WarehouseID]
GO

-- Before the order's receipt is saved again from the handheld's lines (its batch lines deleted
-- next): its stock on order taken off, when it stood on order, and its lines' received
-- quantities back to none.
CREATE PROCEDURE [dbo].[RollbackStockOrder] @StockOrderID bigint
AS
IF EXISTS (SELECT 1 FROM [StockOrder] INNER JOIN [Param] ON [Param].[ID] = [StockOrder].[StatusID]
           WHERE [StockOrder].[ID] = @StockOrderID AND [Param].[Param] = 'STOCK_ORDER_STATUS' AND [Param].[NumField1] = 4)
    UPDATE [WMS_ProdWH] SET [OnOrderQty] = [OnOrderQty] - [Lines].[SOHQuantity]
    FROM [WMS_ProdWH] INNER JOIN (
        SELECT SUM(CASE WHEN [SOL].[SOHQtyOrdered] > [SOL].[SOHQtyReceived] THEN [SOL].[SOHQtyOrdered] - [SOL].[SOHQtyReceived] ELSE 0 END) AS [SOHQuantity],
               [SOL].[ProductID], [SO].[PrincipalID], [SO].[WarehouseID]
        FROM [StockOrderLine] AS [SOL] INNER JOIN [StockOrder] AS [SO] ON [SO].[ID] = [SOL].[StockOrderID]
        WHERE [SOL].[StockOrderID] = @StockOrderID AND [SOL].[ProductID] > 0
        GROUP BY [SOL].[ProductID], [SO].[PrincipalID], [SO].[WarehouseID]) AS [Lines]
    ON [Lines].[ProductID] = [WMS_ProdWH].[ProductID] AND [Lines].[PrincipalID] = [WMS_ProdWH].[PrincipalID] AND [Lines].[WarehouseID] = [WMS_ProdWH].[WarehouseID]
UPDATE [StockOrderLine] SET [QtyReceived] = 0, [SOHQtyReceived] = 0 WHERE [StockOrderID] = @StockOrderID
GO

-- One received batch line of the order, in the arguments' order (clsServerQueue): quantities in
-- the unit @UOMID ([ProdAltUOM]) and in stock units, its bin, batch, grade, dates and stock note
-- (the text @StockNotes when no @StockNotesID is given); the order line it belongs to (with no
-- @StockOrderLineID, the order's line of that product and unit, or a new one ordering
-- @QtyOrdered) adds it to its received quantities. @IsNew and @PDAStockOrderBatchDetailID are
-- not used: no caller says what they change.
CREATE PROCEDURE [dbo].[SaveStockorderBinLine] @StockOrderID bigint, @StockOrderLineID bigint, @ProductID bigint, @SerialBatch nvarchar(255), @QtyReceived decimal(18,6),
    @UOMID bigint, @GradeID bigint, @UseByDate datetime, @MfgDate datetime, @BinLocationID bigint, @ScannedFlag int, @IsNew int, @QtyOrdered decimal(18,6),
    @PDAStockOrderBatchDetailID bigint = 0, @StockNotesID bigint = 0, @StockNotes nvarchar(max) = NULL
AS
DECLARE @Conversion float
SET @Conversion = ISNULL((SELECT [ConversionQty] FROM [ProdAltUOM] WHERE [ID] = @UOMID AND [ConversionQty] <> 0), 1)
IF ISNULL(@StockOrderLineID, 0) = 0
    SELECT @StockOrderLineID = MIN([ID]) FROM [StockOrderLine] WHERE [StockOrderID] = @StockOrderID AND [ProductID] = @ProductID AND [ProductUOMID] = ISNULL(@UOMID, 0)
IF ISNULL(@StockOrderLineID, 0) = 0
BEGIN
    INSERT INTO [StockOrderLine] ([StockOrderID], [ProductID], [ProductUOMID], [QtyOrdered], [SOHQtyOrdered], [LineNumber])
    VALUES (@StockOrderID, @ProductID, ISNULL(@UOMID, 0), ISNULL(@QtyOrdered, 0), ISNULL(@QtyOrdered, 0) * @Conversion,
            CAST((SELECT COUNT(*) + 1 FROM [StockOrderLine] WHERE [StockOrderID] = @StockOrderID) AS nvarchar(20)))
    SET @StockOrderLineID = SCOPE_IDENTITY()
END
IF ISNULL(@StockNotesID, 0) = 0 AND ISNULL(@StockNotes, '') <> ''
BEGIN
    SELECT @StockNotesID = MIN([ID]) FROM [WMS_StockNotes] WHERE [Notes] = @StockNotes
    IF @StockNotesID IS NULL
    BEGIN
        INSERT INTO [WMS_StockNotes] ([Notes]) VALUES (@StockNotes)
        SET @StockNotesID = SCOPE_IDENTITY()
    END
END
INSERT INTO [StockOrderBatchDetail] ([StockOrderID], [StockOrderLineID], [QtyOrdered], [SOHQtyOrdered], [QtyReceived], [SOHQtyReceived], [PDAQtyReceived], [UseByDate], [MfgDate],
    [SerialBatch], [GradeID], [BinLocationID], [ScannedFlag], [StockNotesID])
VALUES (@StockOrderID, @StockOrderLineID, ISNULL(@QtyOrdered, 0), ISNULL(@QtyOrdered, 0) * @Conversion, ISNULL(@QtyReceived, 0), ISNULL(@QtyReceived, 0) * @Conversion,
    ISNULL(@QtyReceived, 0), @UseByDate, @MfgDate, ISNULL(@SerialBatch, ''), ISNULL(@GradeID, 0), ISNULL(@BinLocationID, 0), ISNULL(@ScannedFlag, 0), ISNULL(@StockNotesID, 0))
UPDATE [StockOrderLine] SET [QtyReceived] = [QtyReceived] + ISNULL(@QtyReceived, 0), [SOHQtyReceived] = [SOHQtyReceived] + ISNULL(@QtyReceived, 0) * @Conversion
WHERE [ID] = @StockOrderLineID
GO

-- ---------------------------------------------------------------- Put-away (clsPutAway)
-- The bins a product can be put away to in a warehouse: the warehouse's active bins of no
-- principal or of @PrincipalID, with the code and description in @LanguageID, the codes of the
-- products that have stock in each (LocationProducts, '' for an empty bin), the best ranking of
-- the product's bin ranges ([WMS_ProdWHBinRange], codes from its first to its last bin) that hold
-- the bin (bins in none after them) and the bin's access rating. The caller orders them by
-- RangeRanking, AccessRating and BinLocationCode. @Option (callers always pass 1) is not used: no
-- caller says what it changes.
CREATE FUNCTION [dbo].[GetProductPutAwayBins] (@ProductID bigint, @WarehouseID bigint, @PrincipalID bigint, @Option int, @LanguageID bigint)
RETURNS TABLE
AS
RETURN (
    SELECT [B].[ID] AS [BinLocationID], ISNULL([ML].[Code], [B].[Code]) AS [BinLocationCode], ISNULL([ML].[Description], [B].[Description]) AS [BinLocationDesc],
        ISNULL((SELECT STRING_AGG([Code], ',') FROM (SELECT DISTINCT [P].[Code] FROM [WMS_ProdWHBatchBin] AS [BB] INNER JOIN [Product] AS [P] ON [P].[ID] = [BB].[ProductID]
                                                   WHERE [BB].[BinLocationID] = [B].[ID] AND [BB].[SOHQty] <> 0) AS [Located]), '') AS [LocationProducts],
        ISNULL((SELECT MIN([R].[Ranking]) FROM [WMS_ProdWHBinRange] AS [R] INNER JOIN [WMS_ProdWH] AS [PW] ON [PW].[ID] = [R].[ProductWarehouseID]
                INNER JOIN [WMS_BinLocation] AS [RF] ON [RF].[ID] = [R].[BinLocationFromID] INNER JOIN [WMS_BinLocation] AS [RT] ON [RT].[ID] = [R].[BinLocationToID]
                WHERE [PW].[ProductID] = @ProductID AND [PW].[WarehouseID] = @WarehouseID AND [PW].[PrincipalID] = @PrincipalID
                  AND [B].[Code] >= [RF].[Code] AND [B].[Code] <= [RT].[Code]), 2147483647) AS [RangeRanking],
        ISNULL([AR].[NumField1], 0) AS [AccessRating], [B].[StorageType]
    FROM [WMS_BinLocation] AS [B]
    LEFT JOIN [WMS_BinLocation_ML] AS [ML] ON [ML].[WMS_BinLocationID] = [B].[ID] AND [ML].[LanguageID] = @LanguageID
    LEFT JOIN [Param] AS [AR] ON [AR].[ID] = [B].[AccessRatingID]
    WHERE [B].[WarehouseID] = @WarehouseID AND [B].[Active] <> 0 AND ([B].[PrincipalID] = 0 OR [B].[PrincipalID] = @PrincipalID)
)
GO

-- The same bins less those already used: bins holding stock, and the bins of @ExcludeBins (IDs
-- separated by commas), the filters the caller applies itself when the database lacks this one.
CREATE FUNCTION [dbo].[GetProductPutAwayBins_ExcludeUsed] (@ProductID bigint, @WarehouseID bigint, @PrincipalID bigint, @Option int, @ExcludeBins nvarchar(max), @LanguageID bigint)
RETURNS TABLE
AS
RETURN (
    SELECT * FROM [dbo].[GetProductPutAwayBins](@ProductID, @WarehouseID, @PrincipalID, @Option, @LanguageID) AS [Bins]
    WHERE [LocationProducts] = '' AND ',' + ISNULL(@ExcludeBins, '') + ',' NOT LIKE '%,' + CAST([BinLocationID] AS nvarchar(20)) + ',%'
)
GO

-- The bins a whole package can be put away to: the warehouse's bins as for a product, ranked by
-- no product's ranges.
CREATE FUNCTION [dbo].[GetPackagePutAwayBins] (@PackageID bigint, @WarehouseID bigint, @PrincipalID bigint, @Option int, @LanguageID bigint)
RETURNS TABLE
AS
RETURN (
    SELECT * FROM [dbo].[GetProductPutAwayBins](0, @WarehouseID, @PrincipalID, @Option, @LanguageID) AS [Bins]
)
GO

-- ---------------------------------------------------------------- SMS of a manifest line (clsSendSMS_MessageMedia.PostProcess)
-- The SMS status of a manifest line (MANIFEST_SMS_STATUS, NumField1 1 and 2 sent, 0 and 3 failed,
-- for manifest and transport SMS): the line of its manifest that the SMS log's second document names.
ALTER TABLE [TMS_ManifestLine] ADD [SMSStatusID] bigint NOT NULL DEFAULT 0
GO

CREATE PROCEDURE [dbo].[UpdateManifestLineSMSStatus] @ManifestID bigint, @ManifestLineID bigint, @SMSStatusID bigint
AS
UPDATE [TMS_ManifestLine] SET [SMSStatusID] = @SMSStatusID WHERE [ID] = @ManifestLineID AND [ManifestID] = @ManifestID
GO

-- ---------------------------------------------------------------- A bulk pick slip picked on a handheld (the server's queue, clsServerQueue.ProcessCustomerOrderBulkPick)
-- The slip's orders are those of [CustomerOrder].[BulkPickSlipID] not cancelled
-- (CUSTOMER_ORDER_PHYSICAL_STATUS 8): each is rolled back, picked and committed as one order is.
-- The handheld's pick lines stand for the product (of one destination, a receiver, when it is
-- given) across the slip's orders; the staged pick lines name it.
ALTER TABLE [ServerCustomerOrderBulkPickBatches] ADD [DestinationID] bigint NULL DEFAULT 0
GO

CREATE PROCEDURE [dbo].[RollbackCustOrderBulkSlip] @BulkPickSlipID bigint
AS
DECLARE @CustomerOrderID bigint
DECLARE SlipOrders CURSOR LOCAL FOR
    SELECT [ID] FROM [CustomerOrder] WHERE [BulkPickSlipID] = @BulkPickSlipID
        AND [OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8) ORDER BY [ID]
OPEN SlipOrders
FETCH NEXT FROM SlipOrders INTO @CustomerOrderID
WHILE @@FETCH_STATUS = 0
BEGIN
    EXEC [dbo].[RollbackCustOrder] @CustomerOrderID
    FETCH NEXT FROM SlipOrders INTO @CustomerOrderID
END
CLOSE SlipOrders
DEALLOCATE SlipOrders
GO

CREATE PROCEDURE [dbo].[PickBulkCustOrder] @BulkPickSlipID bigint, @UserID bigint
AS
DECLARE @CustomerOrderID bigint
DECLARE SlipOrders CURSOR LOCAL FOR
    SELECT [ID] FROM [CustomerOrder] WHERE [BulkPickSlipID] = @BulkPickSlipID
        AND [OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8) ORDER BY [ID]
OPEN SlipOrders
FETCH NEXT FROM SlipOrders INTO @CustomerOrderID
WHILE @@FETCH_STATUS = 0
BEGIN
    EXEC [dbo].[PickCustOrder] @CustomerOrderID, @UserID
    FETCH NEXT FROM SlipOrders INTO @CustomerOrderID
END
CLOSE SlipOrders
DEALLOCATE SlipOrders
GO

CREATE PROCEDURE [dbo].[UpdateBulkCustOrdCommitments] @BulkPickSlipID bigint
AS
DECLARE @CustomerOrderID bigint
DECLARE SlipOrders CURSOR LOCAL FOR
    SELECT [ID] FROM [CustomerOrder] WHERE [BulkPickSlipID] = @BulkPickSlipID
        AND [OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8) ORDER BY [ID]
OPEN SlipOrders
FETCH NEXT FROM SlipOrders INTO @CustomerOrderID
WHILE @@FETCH_STATUS = 0
BEGIN
    EXEC [dbo].[UpdateCustOrdCommitments] @CustomerOrderID
    FETCH NEXT FROM SlipOrders INTO @CustomerOrderID
END
CLOSE SlipOrders
DEALLOCATE SlipOrders
GO

-- One pick line of the slip: @QtyShipped (@QtyPicked) of the batch in @BinLocationID, in the unit
-- @ProductUOMID, shared over the slip orders' lines of the product (and unit, and destination)
-- that still want some, in order of the orders and their lines, each up to what it still wants;
-- each share a pick batch line (no quantity ordered) of its order line, which ships it.
CREATE PROCEDURE [dbo].[SaveCustOrdBulkPickBatchLine] @BulkPickSlipID bigint, @QtyShipped decimal(18,6), @QtyPicked decimal(18,6), @PickedFlag int, @BinLocationID bigint,
    @ProductID bigint, @ProductUOMID bigint, @SerialBatch nvarchar(255), @GradeID bigint, @UseByDate datetime, @MfgDate datetime, @PackageID bigint, @DestinationID bigint
AS
DECLARE @Conversion float
DECLARE @BatchBinID bigint
DECLARE @BatchID bigint
DECLARE @CustomerOrderID bigint
DECLARE @CustomerOrderLineID bigint
DECLARE @Wanted decimal(18,6)
DECLARE @Shipped decimal(18,6)
DECLARE @Picked decimal(18,6)
DECLARE @LineShipped decimal(18,6)
DECLARE @LinePicked decimal(18,6)
SET @Conversion = ISNULL((SELECT [ConversionQty] FROM [ProdAltUOM] WHERE [ID] = @ProductUOMID AND [ConversionQty] <> 0), 1)
SELECT @BatchBinID = MIN([Bin].[ID]) FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [CustomerOrderBulkSlip] AS [Slip] ON [Slip].[ID] = @BulkPickSlipID
WHERE [Bin].[WarehouseID] = [Slip].[WarehouseID] AND (ISNULL([Slip].[PrincipalID], 0) = 0 OR [Bin].[PrincipalID] = [Slip].[PrincipalID]) AND [Bin].[ProductID] = @ProductID
    AND [Bin].[BinLocationID] = @BinLocationID AND [Bin].[Serial_Batch] = ISNULL(@SerialBatch, '') AND [Bin].[GradeID] = ISNULL(@GradeID, 0)
    AND ([Bin].[UseByDate] = @UseByDate OR ([Bin].[UseByDate] IS NULL AND @UseByDate IS NULL)) AND ([Bin].[MfgDate] = @MfgDate OR ([Bin].[MfgDate] IS NULL AND @MfgDate IS NULL))
SELECT @BatchID = MIN([Batch].[ID]) FROM [WMS_ProdWHBatch] AS [Batch] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = @BatchBinID
WHERE [Batch].[ProductID] = [Bin].[ProductID] AND [Batch].[PrincipalID] = [Bin].[PrincipalID] AND [Batch].[WarehouseID] = [Bin].[WarehouseID]
    AND [Batch].[Serial_Batch] = [Bin].[Serial_Batch] AND [Batch].[GradeID] = [Bin].[GradeID]
    AND ([Batch].[UseByDate] = [Bin].[UseByDate] OR ([Batch].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
    AND ([Batch].[MfgDate] = [Bin].[MfgDate] OR ([Batch].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL))
SET @Shipped = ISNULL(@QtyShipped, 0)
SET @Picked = ISNULL(@QtyPicked, 0)
DECLARE SlipLines CURSOR LOCAL FOR
    SELECT [COL].[CustomerOrderID], [COL].[ID], [COL].[QtyOrdered] - [COL].[QtyShipped]
    FROM [CustomerOrderLine] AS [COL] INNER JOIN [CustomerOrder] AS [CO] ON [CO].[ID] = [COL].[CustomerOrderID]
    WHERE [CO].[BulkPickSlipID] = @BulkPickSlipID AND [COL].[ProductID] = @ProductID AND [COL].[QtyOrdered] > [COL].[QtyShipped]
        AND (ISNULL(@ProductUOMID, 0) = 0 OR [COL].[ProductUOMID] = @ProductUOMID) AND (ISNULL(@DestinationID, 0) = 0 OR [CO].[DestinationID] = @DestinationID)
        AND [CO].[OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'CUSTOMER_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8)
    ORDER BY [CO].[ID], [COL].[ID]
OPEN SlipLines
FETCH NEXT FROM SlipLines INTO @CustomerOrderID, @CustomerOrderLineID, @Wanted
WHILE @@FETCH_STATUS = 0 AND (@Shipped > 0 OR @Picked > 0)
BEGIN
    SET @LineShipped = CASE WHEN @Shipped < @Wanted THEN @Shipped ELSE @Wanted END
    SET @LinePicked = CASE WHEN @Picked < @Wanted THEN @Picked ELSE @Wanted END
    INSERT INTO [CustomerOrderBatchDetail] ([CustomerOrderID], [CustomerOrderLineID], [ProductID], [ProdWHBatchBinID], [SerialBatchID], [SerialBatch], [GradeID], [UseByDate], [MfgDate],
        [QtyOrdered], [QtyPicked], [QtyShipped], [SOHQtyOrdered], [SOHQtyShipped], [PackageID], [PickedFlag], [PickProdAltUOMID], [PickUOMPickedQty], [PickUOMShippedQty])
    VALUES (@CustomerOrderID, @CustomerOrderLineID, @ProductID, ISNULL(@BatchBinID, 0), ISNULL(@BatchID, 0), ISNULL(@SerialBatch, ''), ISNULL(@GradeID, 0), @UseByDate, @MfgDate,
        0, @LinePicked, @LineShipped, 0, @LineShipped * @Conversion, ISNULL(@PackageID, 0), ISNULL(@PickedFlag, 0), ISNULL(@ProductUOMID, 0), @LinePicked, @LineShipped)
    UPDATE [CustomerOrderLine] SET [QtyShipped] = [QtyShipped] + @LineShipped WHERE [ID] = @CustomerOrderLineID
    SET @Shipped = @Shipped - @LineShipped
    SET @Picked = @Picked - @LinePicked
    FETCH NEXT FROM SlipLines INTO @CustomerOrderID, @CustomerOrderLineID, @Wanted
END
CLOSE SlipLines
DEALLOCATE SlipLines
GO

-- Stock a handheld picked for the slip from another bin than the one it stood in: @QtyPicked (in
-- the unit @ProductUOMID) of the batch moved from its row in @StockBinLocationID to its row in
-- @BinLocationID (made when the bin holds none), with the two movement transactions
-- (StockTransType.STOCKMOVEMENT, 3) referring to the slip. @DestinationID does not change a move.
CREATE PROCEDURE [dbo].[PickCustOrderBulkSlipkMoveStock] @BulkPickSlipID bigint, @QtyPicked decimal(18,6), @BinLocationID bigint, @ProductID bigint, @ProductUOMID bigint,
    @SerialBatch nvarchar(255), @GradeID bigint, @UseByDate datetime, @MfgDate datetime, @DestinationID bigint, @StockBinLocationID bigint, @UserID bigint
AS
DECLARE @FromID bigint
DECLARE @ToID bigint
DECLARE @SOHQty decimal(18,6)
SET @SOHQty = ISNULL(@QtyPicked, 0) * ISNULL((SELECT [ConversionQty] FROM [ProdAltUOM] WHERE [ID] = @ProductUOMID AND [ConversionQty] <> 0), 1)
SELECT @FromID = MIN([Bin].[ID]) FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [CustomerOrderBulkSlip] AS [Slip] ON [Slip].[ID] = @BulkPickSlipID
WHERE [Bin].[WarehouseID] = [Slip].[WarehouseID] AND (ISNULL([Slip].[PrincipalID], 0) = 0 OR [Bin].[PrincipalID] = [Slip].[PrincipalID]) AND [Bin].[ProductID] = @ProductID
    AND [Bin].[BinLocationID] = @StockBinLocationID AND [Bin].[Serial_Batch] = ISNULL(@SerialBatch, '') AND [Bin].[GradeID] = ISNULL(@GradeID, 0)
    AND ([Bin].[UseByDate] = @UseByDate OR ([Bin].[UseByDate] IS NULL AND @UseByDate IS NULL)) AND ([Bin].[MfgDate] = @MfgDate OR ([Bin].[MfgDate] IS NULL AND @MfgDate IS NULL))
IF NOT EXISTS (SELECT 1 FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [WMS_ProdWHBatchBin] AS [Source] ON [Source].[ID] = @FromID
               WHERE [Bin].[BinLocationID] = @BinLocationID AND [Bin].[PrincipalID] = [Source].[PrincipalID] AND [Bin].[WarehouseID] = [Source].[WarehouseID]
                 AND [Bin].[ProductID] = [Source].[ProductID] AND [Bin].[Serial_Batch] = [Source].[Serial_Batch] AND [Bin].[GradeID] = [Source].[GradeID] AND [Bin].[StockNotesID] = [Source].[StockNotesID]
                 AND ([Bin].[UseByDate] = [Source].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [Source].[UseByDate] IS NULL))
                 AND ([Bin].[MfgDate] = [Source].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [Source].[MfgDate] IS NULL)))
    INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [GradeID], [Serial_Batch], [UseByDate], [MfgDate], [StockNotesID])
    SELECT [PrincipalID], [ProductID], [WarehouseID], @BinLocationID, [GradeID], [Serial_Batch], [UseByDate], [MfgDate], [StockNotesID] FROM [WMS_ProdWHBatchBin] WHERE [ID] = @FromID
SELECT @ToID = MIN([Bin].[ID]) FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [WMS_ProdWHBatchBin] AS [Source] ON [Source].[ID] = @FromID
WHERE [Bin].[BinLocationID] = @BinLocationID AND [Bin].[PrincipalID] = [Source].[PrincipalID] AND [Bin].[WarehouseID] = [Source].[WarehouseID]
    AND [Bin].[ProductID] = [Source].[ProductID] AND [Bin].[Serial_Batch] = [Source].[Serial_Batch] AND [Bin].[GradeID] = [Source].[GradeID] AND [Bin].[StockNotesID] = [Source].[StockNotesID]
    AND ([Bin].[UseByDate] = [Source].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [Source].[UseByDate] IS NULL))
    AND ([Bin].[MfgDate] = [Source].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [Source].[MfgDate] IS NULL))
UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] - @SOHQty, [LastMovement] = GETDATE() WHERE [ID] = @FromID
UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] + @SOHQty, [LastMovement] = GETDATE() WHERE [ID] = @ToID
INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [GradeID], [Qty], [TransactionQty], [TransactionDate], [TransactionType],
    [DocumentDate], [ReferenceID], [Reference], [UserID], [UOMID], [UseByDate], [MfgDate], [StockNotesID])
SELECT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], [Bin].[BinLocationID], [Bin].[Serial_Batch], [Bin].[GradeID],
    CASE WHEN [Bin].[ID] = @FromID THEN -@SOHQty ELSE @SOHQty END, CASE WHEN [Bin].[ID] = @FromID THEN -@QtyPicked ELSE @QtyPicked END, GETDATE(), 3,
    GETDATE(), @BulkPickSlipID, [Slip].[SlipNumber], @UserID, ISNULL(@ProductUOMID, 0), [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [CustomerOrderBulkSlip] AS [Slip] ON [Slip].[ID] = @BulkPickSlipID
WHERE [Bin].[ID] IN (@FromID, @ToID)
GO

-- ---------------------------------------------------------------- A purchase order received on a handheld (the server's queue, clsServerQueue.ProcessPurchaseOrder)
-- A purchase order that a handheld receipt starts: principal, warehouse, supplier, reference, the
-- user and the delivery docket; entered (PURCHASE_ORDER_STATUS 1), the caller then sets the rest
-- and reads its ID as the connection's identity.
CREATE PROCEDURE [dbo].[InsertPurchaseOrder] @PrincipalID bigint, @WarehouseID bigint, @SupplierID bigint, @Reference nvarchar(255), @UserID bigint, @DeliveryDocketNo nvarchar(255)
AS
INSERT INTO [PurchaseOrder] ([PrincipalID], [WarehouseID], [SupplierID], [Reference], [EnteredByID], [LastUpdatedByID], [DeliveryDocketNo], [OrderDate], [LastUpdated], [StatusID])
VALUES (@PrincipalID, @WarehouseID, @SupplierID, ISNULL(@Reference, ''), @UserID, @UserID, ISNULL(@DeliveryDocketNo, ''), GETDATE(), GETDATE(),
        ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_STATUS' AND [NumField1] = 1), 0))
GO

-- One received bin line of the order, in the arguments' order (clsServerQueue): the order line
-- of the product and unit @UOMID ([ProdAltUOM]; with no @PurchaseOrderLineID, the order's line of
-- them, or a new one ordering what came), a batch line of it with the batch, grade, use-by date
-- and bin. Part received (the handheld's order, PURCHASE_ORDER_STATUS 6), as the queue keeps an
-- existing line's batches, the quantity is only scanned (PDAQtyReceived); else received, on the
-- line too. @Option (the queue always passes 0) is not used: no caller says what it stands for.
CREATE PROCEDURE [dbo].[SavePurchaseOrderBinLine] @PurchaseOrderID bigint, @PurchaseOrderLineID bigint, @ProductID bigint, @SerialBatch nvarchar(255), @QtyReceived decimal(18,6),
    @UOMID bigint, @GradeID bigint, @UseByDate datetime, @BinLocationID bigint, @Option int, @IsPartReceived int
AS
DECLARE @Conversion float
DECLARE @Received decimal(18,6)
SET @Conversion = ISNULL((SELECT [ConversionQty] FROM [ProdAltUOM] WHERE [ID] = @UOMID AND [ConversionQty] <> 0), 1)
SET @Received = CASE WHEN ISNULL(@IsPartReceived, 0) = 1 THEN 0 ELSE ISNULL(@QtyReceived, 0) END
IF ISNULL(@PurchaseOrderLineID, 0) = 0
    SELECT @PurchaseOrderLineID = MIN([ID]) FROM [PurchaseOrderLine] WHERE [PurchaseOrderID] = @PurchaseOrderID AND [ProductID] = @ProductID AND [ProductUOMID] = ISNULL(@UOMID, 0)
IF ISNULL(@PurchaseOrderLineID, 0) = 0
BEGIN
    INSERT INTO [PurchaseOrderLine] ([PurchaseOrderID], [ProductID], [ProductUOMID], [QtyOrdered], [SOHQtyOrdered])
    VALUES (@PurchaseOrderID, @ProductID, ISNULL(@UOMID, 0), ISNULL(@QtyReceived, 0), ISNULL(@QtyReceived, 0) * @Conversion)
    SET @PurchaseOrderLineID = SCOPE_IDENTITY()
END
INSERT INTO [PurchaseOrderBatchDetail] ([PurchaseOrderID], [PurchaseOrderLineID], [ProductID], [QtyOrdered], [SOHQtyOrdered], [QtyReceived], [SOHQtyReceived], [PDAQtyReceived],
    [SerialBatch], [UseByDate], [GradeID], [BinLocationID])
VALUES (@PurchaseOrderID, @PurchaseOrderLineID, @ProductID, ISNULL(@QtyReceived, 0), ISNULL(@QtyReceived, 0) * @Conversion, @Received, @Received * @Conversion,
    CASE WHEN ISNULL(@IsPartReceived, 0) = 1 THEN ISNULL(@QtyReceived, 0) ELSE 0 END, ISNULL(@SerialBatch, ''), @UseByDate, ISNULL(@GradeID, 0), ISNULL(@BinLocationID, 0))
UPDATE [PurchaseOrderLine] SET [QtyReceived] = [QtyReceived] + @Received, [SOHQtyReceived] = [SOHQtyReceived] + @Received * @Conversion WHERE [ID] = @PurchaseOrderLineID
GO

-- ---------------------------------------------------------------- A warehouse's quantities put right after a sync (clsSyncConfig's post-processing)
-- On order in the warehouse ([WMS_ProdWH].[OnOrderQty], FcstOnOrderQty of forecasts) made again
-- from its open purchase orders as clsPurchaseOrderLine puts them on order (each line's stock
-- quantity ordered less received; none for a receipted, cancelled or sundry order: PURCHASE_ORDER_STATUS
-- 2, 3, PURCHASE_ORDER_TYPE 2) and from its stock orders on order (STOCK_ORDER_STATUS 4).
CREATE PROCEDURE [dbo].[CorrectWHOnOrderQuantities] @WarehouseID bigint
AS
UPDATE [WMS_ProdWH] SET
    [OnOrderQty] = ISNULL((SELECT SUM(CASE WHEN [POL].[SOHQtyOrdered] > [POL].[SOHQtyReceived] THEN [POL].[SOHQtyOrdered] - [POL].[SOHQtyReceived] ELSE 0 END)
                           FROM [PurchaseOrderLine] AS [POL] INNER JOIN [PurchaseOrder] AS [PO] ON [PO].[ID] = [POL].[PurchaseOrderID]
                           WHERE [PO].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [POL].[ProductID] = [WMS_ProdWH].[ProductID]
                             AND [PO].[StatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_STATUS' AND [NumField1] IN (2, 3, 5))
                             AND [PO].[OrderTypeID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_TYPE' AND [NumField1] = 2)), 0)
                 + ISNULL((SELECT SUM(CASE WHEN [SOL].[SOHQtyOrdered] > [SOL].[SOHQtyReceived] THEN [SOL].[SOHQtyOrdered] - [SOL].[SOHQtyReceived] ELSE 0 END)
                           FROM [StockOrderLine] AS [SOL] INNER JOIN [StockOrder] AS [SO] ON [SO].[ID] = [SOL].[StockOrderID]
                           WHERE [SO].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [SO].[PrincipalID] = [WMS_ProdWH].[PrincipalID] AND [SOL].[ProductID] = [WMS_ProdWH].[ProductID]
                             AND [SO].[StatusID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'STOCK_ORDER_STATUS' AND [NumField1] = 4)), 0),
    [FcstOnOrderQty] = ISNULL((SELECT SUM(CASE WHEN [POL].[SOHQtyOrdered] > [POL].[SOHQtyReceived] THEN [POL].[SOHQtyOrdered] - [POL].[SOHQtyReceived] ELSE 0 END)
                               FROM [PurchaseOrderLine] AS [POL] INNER JOIN [PurchaseOrder] AS [PO] ON [PO].[ID] = [POL].[PurchaseOrderID]
                               WHERE [PO].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [POL].[ProductID] = [WMS_ProdWH].[ProductID]
                                 AND [PO].[StatusID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_STATUS' AND [NumField1] = 5)
                                 AND [PO].[OrderTypeID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'PURCHASE_ORDER_TYPE' AND [NumField1] = 2)), 0)
WHERE [WarehouseID] = @WarehouseID
GO

-- Committed in the warehouse to sales orders ([WMS_ProdWH].[CommittedQty], FcstCommittedQty of
-- forecasts) made again from its sales order lines as clsSalesOrderLine commits them (each line's
-- stock quantity ordered less shipped; none for a credit note or an order despatched, delivered,
-- cancelled, quoted or invoiced: SALES_ORDER_PHYSICAL_STATUS 6, 7, 8, 11, 24; forecasts 9).
CREATE PROCEDURE [dbo].[CorrectSalesOrderWHCommitments] @WarehouseID bigint
AS
UPDATE [WMS_ProdWH] SET
    [CommittedQty] = ISNULL((SELECT SUM(CASE WHEN [L].[SOHQtyOrdered] > [L].[SOHQtyShipped] THEN [L].[SOHQtyOrdered] - [L].[SOHQtyShipped] ELSE 0 END)
                             FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
                             WHERE [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID] AND [O].[IsCreditNote] <> 1
                               AND [O].[OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] IN (6, 7, 8, 9, 11, 24))), 0),
    [FcstCommittedQty] = ISNULL((SELECT SUM(CASE WHEN [L].[SOHQtyOrdered] > [L].[SOHQtyShipped] THEN [L].[SOHQtyOrdered] - [L].[SOHQtyShipped] ELSE 0 END)
                                 FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
                                 WHERE [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID] AND [O].[IsCreditNote] <> 1
                                   AND [O].[OperationalStatusID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 9)), 0)
WHERE [WarehouseID] = @WarehouseID
GO

-- ---------------------------------------------------------------- A sales order bulk pick slip picked on a handheld (the server's queue, clsServerQueue.ProcessSalesOrderBulkSlip)
-- The slip's orders are those of [SalesOrder].[BulkPickSlipID] not cancelled (SALES_ORDER_PHYSICAL_STATUS 8).
-- Their lines commit their outstanding stock (ordered less shipped) in [WMS_ProdWH] as
-- clsSalesOrderLine does (FcstCommittedQty for a forecast, 9; none for a credit note or an order
-- despatched, delivered, quoted or invoiced: 6, 7, 11, 24). Picked stock is reserved
-- ([WMS_ProdWHBatchBin].[ReservedQty]) in the order's dispatch bin, or with none in its batch lines' rows.

CREATE PROCEDURE [dbo].[PDA_UpdateBulkSalesOrdCommitments] @BulkPickSlipID bigint
AS
UPDATE [WMS_ProdWH] SET
    [CommittedQty] = [CommittedQty] + ISNULL((SELECT SUM(CASE WHEN [L].[SOHQtyOrdered] > [L].[SOHQtyShipped] THEN [L].[SOHQtyOrdered] - [L].[SOHQtyShipped] ELSE 0 END)
        FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
        WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID] AND [O].[IsCreditNote] <> 1
          AND [O].[OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] IN (6, 7, 8, 9, 11, 24))), 0),
    [FcstCommittedQty] = [FcstCommittedQty] + ISNULL((SELECT SUM(CASE WHEN [L].[SOHQtyOrdered] > [L].[SOHQtyShipped] THEN [L].[SOHQtyOrdered] - [L].[SOHQtyShipped] ELSE 0 END)
        FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
        WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID] AND [O].[IsCreditNote] <> 1
          AND [O].[OperationalStatusID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 9)), 0)
WHERE EXISTS (SELECT 1 FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
              WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID])
GO

-- Before the slip's picks are saved again: its orders' commitments and reservations taken off,
-- and their lines' stock shipped back to none (the queue sets their quantity shipped to none).
CREATE PROCEDURE [dbo].[PDA_RollbackSalesOrderBulkSlip] @BulkPickSlipID bigint
AS
UPDATE [WMS_ProdWH] SET
    [CommittedQty] = [CommittedQty] - ISNULL((SELECT SUM(CASE WHEN [L].[SOHQtyOrdered] > [L].[SOHQtyShipped] THEN [L].[SOHQtyOrdered] - [L].[SOHQtyShipped] ELSE 0 END)
        FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
        WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID] AND [O].[IsCreditNote] <> 1
          AND [O].[OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] IN (6, 7, 8, 9, 11, 24))), 0),
    [FcstCommittedQty] = [FcstCommittedQty] - ISNULL((SELECT SUM(CASE WHEN [L].[SOHQtyOrdered] > [L].[SOHQtyShipped] THEN [L].[SOHQtyOrdered] - [L].[SOHQtyShipped] ELSE 0 END)
        FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
        WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID] AND [O].[IsCreditNote] <> 1
          AND [O].[OperationalStatusID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 9)), 0)
WHERE EXISTS (SELECT 1 FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
              WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [L].[ProductID] = [WMS_ProdWH].[ProductID])
UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] - ISNULL((
    SELECT SUM([D].[SOHQtyShipped]) FROM [SalesOrderBatchDetail] AS [D] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [D].[SalesOrderID]
    INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
    WHERE [O].[BulkPickSlipID] = @BulkPickSlipID
      AND [O].[OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8)
      AND (([O].[DispatchBinID] = 0 AND [Bin].[ID] = [WMS_ProdWHBatchBin].[ID])
        OR ([O].[DispatchBinID] > 0 AND [WMS_ProdWHBatchBin].[BinLocationID] = [O].[DispatchBinID] AND [Bin].[PrincipalID] = [WMS_ProdWHBatchBin].[PrincipalID]
            AND [Bin].[WarehouseID] = [WMS_ProdWHBatchBin].[WarehouseID] AND [Bin].[ProductID] = [WMS_ProdWHBatchBin].[ProductID] AND [Bin].[Serial_Batch] = [WMS_ProdWHBatchBin].[Serial_Batch]
            AND [Bin].[GradeID] = [WMS_ProdWHBatchBin].[GradeID] AND [Bin].[StockNotesID] = [WMS_ProdWHBatchBin].[StockNotesID]
            AND ([Bin].[UseByDate] = [WMS_ProdWHBatchBin].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [WMS_ProdWHBatchBin].[UseByDate] IS NULL))
            AND ([Bin].[MfgDate] = [WMS_ProdWHBatchBin].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [WMS_ProdWHBatchBin].[MfgDate] IS NULL))))), 0)
WHERE [ProductID] IN (SELECT [D].[ProductID] FROM [SalesOrderBatchDetail] AS [D] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [D].[SalesOrderID] WHERE [O].[BulkPickSlipID] = @BulkPickSlipID)
UPDATE [SalesOrderLine] SET [SOHQtyShipped] = 0 WHERE [SalesOrderID] IN (SELECT [ID] FROM [SalesOrder] WHERE [BulkPickSlipID] = @BulkPickSlipID
    AND [OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8))
GO

-- One pick line of the slip, shared over the slip orders' lines as for a customer order bulk slip
-- (SaveCustOrdBulkPickBatchLine); the stock row is the slip warehouse's of any principal.
CREATE PROCEDURE [dbo].[PDA_SaveSalesOrdBulkPickBatchLine] @BulkPickSlipID bigint, @QtyShipped decimal(18,6), @QtyPicked decimal(18,6), @PickedFlag int, @BinLocationID bigint,
    @ProductID bigint, @ProductUOMID bigint, @SerialBatch nvarchar(255), @GradeID bigint, @UseByDate datetime, @MfgDate datetime, @PackageID bigint
AS
DECLARE @Conversion float
DECLARE @BatchBinID bigint
DECLARE @BatchID bigint
DECLARE @SalesOrderID bigint
DECLARE @SalesOrderLineID bigint
DECLARE @Wanted decimal(18,6)
DECLARE @Shipped decimal(18,6)
DECLARE @Picked decimal(18,6)
DECLARE @LineShipped decimal(18,6)
DECLARE @LinePicked decimal(18,6)
SET @Conversion = ISNULL((SELECT [ConversionQty] FROM [ProdAltUOM] WHERE [ID] = @ProductUOMID AND [ConversionQty] <> 0), 1)
SELECT @BatchBinID = MIN([Bin].[ID]) FROM [WMS_ProdWHBatchBin] AS [Bin] INNER JOIN [SalesOrderBulkSlip] AS [Slip] ON [Slip].[ID] = @BulkPickSlipID
WHERE [Bin].[WarehouseID] = [Slip].[WarehouseID] AND [Bin].[ProductID] = @ProductID AND [Bin].[BinLocationID] = @BinLocationID
    AND [Bin].[Serial_Batch] = ISNULL(@SerialBatch, '') AND [Bin].[GradeID] = ISNULL(@GradeID, 0)
    AND ([Bin].[UseByDate] = @UseByDate OR ([Bin].[UseByDate] IS NULL AND @UseByDate IS NULL)) AND ([Bin].[MfgDate] = @MfgDate OR ([Bin].[MfgDate] IS NULL AND @MfgDate IS NULL))
SELECT @BatchID = MIN([Batch].[ID]) FROM [WMS_ProdWHBatch] AS [Batch] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = @BatchBinID
WHERE [Batch].[ProductID] = [Bin].[ProductID] AND [Batch].[PrincipalID] = [Bin].[PrincipalID] AND [Batch].[WarehouseID] = [Bin].[WarehouseID]
    AND [Batch].[Serial_Batch] = [Bin].[Serial_Batch] AND [Batch].[GradeID] = [Bin].[GradeID]
    AND ([Batch].[UseByDate] = [Bin].[UseByDate] OR ([Batch].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
    AND ([Batch].[MfgDate] = [Bin].[MfgDate] OR ([Batch].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL))
SET @Shipped = ISNULL(@QtyShipped, 0)
SET @Picked = ISNULL(@QtyPicked, 0)
DECLARE SlipLines CURSOR LOCAL FOR
    SELECT [L].[SalesOrderID], [L].[ID], [L].[QtyOrdered] - [L].[QtyShipped]
    FROM [SalesOrderLine] AS [L] INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [L].[SalesOrderID]
    WHERE [O].[BulkPickSlipID] = @BulkPickSlipID AND [L].[ProductID] = @ProductID AND [L].[QtyOrdered] > [L].[QtyShipped]
        AND (ISNULL(@ProductUOMID, 0) = 0 OR [L].[ProductUOMID] = @ProductUOMID)
        AND [O].[OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8)
    ORDER BY [O].[ID], [L].[ID]
OPEN SlipLines
FETCH NEXT FROM SlipLines INTO @SalesOrderID, @SalesOrderLineID, @Wanted
WHILE @@FETCH_STATUS = 0 AND (@Shipped > 0 OR @Picked > 0)
BEGIN
    SET @LineShipped = CASE WHEN @Shipped < @Wanted THEN @Shipped ELSE @Wanted END
    SET @LinePicked = CASE WHEN @Picked < @Wanted THEN @Picked ELSE @Wanted END
    INSERT INTO [SalesOrderBatchDetail] ([SalesOrderID], [SalesOrderLineID], [ProductID], [ProdWHBatchBinID], [SerialBatchID], [SerialBatch], [GradeID], [UseByDate], [MfgDate],
        [QtyOrdered], [QtyPicked], [QtyShipped], [SOHQtyOrdered], [SOHQtyShipped], [PackageID], [PickedFlag])
    VALUES (@SalesOrderID, @SalesOrderLineID, @ProductID, ISNULL(@BatchBinID, 0), ISNULL(@BatchID, 0), ISNULL(@SerialBatch, ''), ISNULL(@GradeID, 0), @UseByDate, @MfgDate,
        0, @LinePicked, @LineShipped, 0, @LineShipped * @Conversion, ISNULL(@PackageID, 0), ISNULL(@PickedFlag, 0))
    UPDATE [SalesOrderLine] SET [QtyShipped] = [QtyShipped] + @LineShipped, [SOHQtyShipped] = [SOHQtyShipped] + @LineShipped * @Conversion WHERE [ID] = @SalesOrderLineID
    SET @Shipped = @Shipped - @LineShipped
    SET @Picked = @Picked - @LinePicked
    FETCH NEXT FROM SlipLines INTO @SalesOrderID, @SalesOrderLineID, @Wanted
END
CLOSE SlipLines
DEALLOCATE SlipLines
GO

-- The slip picked: each order's picked stock moved from its batch lines' rows into its dispatch
-- bin (rows made there when missing, with the movement transactions, StockTransType 3) and
-- reserved there, or with no dispatch bin reserved in its own rows; the orders and the slip
-- Picked (5), as the queue's other action returns them to Part picked (4) itself.
CREATE PROCEDURE [dbo].[PDA_PickBulkSalesOrder] @BulkPickSlipID bigint, @UserID bigint
AS
DECLARE @SalesOrderID bigint
DECLARE @DispatchBinID bigint
DECLARE SlipOrders CURSOR LOCAL FOR
    SELECT [ID], [DispatchBinID] FROM [SalesOrder] WHERE [BulkPickSlipID] = @BulkPickSlipID
        AND [OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8) ORDER BY [ID]
OPEN SlipOrders
FETCH NEXT FROM SlipOrders INTO @SalesOrderID, @DispatchBinID
WHILE @@FETCH_STATUS = 0
BEGIN
    IF @DispatchBinID > 0
    BEGIN
        INSERT INTO [WMS_ProdWHBatchBin] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [GradeID], [Serial_Batch], [UseByDate], [MfgDate], [StockNotesID])
        SELECT DISTINCT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], @DispatchBinID, [Bin].[GradeID], [Bin].[Serial_Batch], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
        FROM [SalesOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
        WHERE [D].[SalesOrderID] = @SalesOrderID AND [D].[SOHQtyShipped] <> 0 AND NOT EXISTS (
            SELECT 1 FROM [WMS_ProdWHBatchBin] AS [Dsp] WHERE [Dsp].[BinLocationID] = @DispatchBinID AND [Dsp].[PrincipalID] = [Bin].[PrincipalID] AND [Dsp].[WarehouseID] = [Bin].[WarehouseID]
                AND [Dsp].[ProductID] = [Bin].[ProductID] AND [Dsp].[Serial_Batch] = [Bin].[Serial_Batch] AND [Dsp].[GradeID] = [Bin].[GradeID] AND [Dsp].[StockNotesID] = [Bin].[StockNotesID]
                AND ([Dsp].[UseByDate] = [Bin].[UseByDate] OR ([Dsp].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
                AND ([Dsp].[MfgDate] = [Bin].[MfgDate] OR ([Dsp].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL)))
        INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [GradeID], [Qty], [TransactionQty], [TransactionDate], [TransactionType],
            [DocumentDate], [ReferenceID], [ReferenceDetailLineID], [Reference], [UserID], [UOMID], [UseByDate], [MfgDate], [StockNotesID], [PackageID])
        SELECT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], [Moves].[BinLocationID], [Bin].[Serial_Batch], [Bin].[GradeID], [Moves].[Sign] * [D].[SOHQtyShipped],
            [Moves].[Sign] * [D].[QtyShipped], GETDATE(), 3, GETDATE(), @SalesOrderID, [D].[SalesOrderLineID], [O].[OrderNo], @UserID, [L].[ProductUOMID],
            [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID], [D].[PackageID]
        FROM [SalesOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
        INNER JOIN [SalesOrder] AS [O] ON [O].[ID] = [D].[SalesOrderID] INNER JOIN [SalesOrderLine] AS [L] ON [L].[ID] = [D].[SalesOrderLineID]
        INNER JOIN (SELECT -1 AS [Sign], [ID], [BinLocationID] FROM [WMS_ProdWHBatchBin] UNION ALL SELECT 1, [ID], @DispatchBinID FROM [WMS_ProdWHBatchBin]) AS [Moves] ON [Moves].[ID] = [Bin].[ID]
        WHERE [D].[SalesOrderID] = @SalesOrderID AND [D].[SOHQtyShipped] <> 0 AND [Bin].[BinLocationID] <> @DispatchBinID
        UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] - [Lines].[SOHQuantity], [LastMovement] = GETDATE()
        FROM [WMS_ProdWHBatchBin] INNER JOIN (
            SELECT SUM([SOHQtyShipped]) AS [SOHQuantity], [ProdWHBatchBinID] FROM [SalesOrderBatchDetail]
            WHERE [SalesOrderID] = @SalesOrderID GROUP BY [ProdWHBatchBinID]) AS [Lines] ON [Lines].[ProdWHBatchBinID] = [WMS_ProdWHBatchBin].[ID]
        WHERE [WMS_ProdWHBatchBin].[BinLocationID] <> @DispatchBinID
        UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] + [Lines].[MovedQuantity], [ReservedQty] = [ReservedQty] + [Lines].[SOHQuantity], [LastMovement] = GETDATE()
        FROM [WMS_ProdWHBatchBin] INNER JOIN (
            SELECT SUM([D].[SOHQtyShipped]) AS [SOHQuantity], SUM(CASE WHEN [Bin].[BinLocationID] <> @DispatchBinID THEN [D].[SOHQtyShipped] ELSE 0 END) AS [MovedQuantity],
                   [Bin].[PrincipalID], [Bin].[WarehouseID], [Bin].[ProductID], [Bin].[Serial_Batch], [Bin].[GradeID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]
            FROM [SalesOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
            WHERE [D].[SalesOrderID] = @SalesOrderID
            GROUP BY [Bin].[PrincipalID], [Bin].[WarehouseID], [Bin].[ProductID], [Bin].[Serial_Batch], [Bin].[GradeID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID]) AS [Lines]
        ON [Lines].[PrincipalID] = [WMS_ProdWHBatchBin].[PrincipalID] AND [Lines].[WarehouseID] = [WMS_ProdWHBatchBin].[WarehouseID] AND [Lines].[ProductID] = [WMS_ProdWHBatchBin].[ProductID]
            AND [Lines].[Serial_Batch] = [WMS_ProdWHBatchBin].[Serial_Batch] AND [Lines].[GradeID] = [WMS_ProdWHBatchBin].[GradeID] AND [Lines].[StockNotesID] = [WMS_ProdWHBatchBin].[StockNotesID]
            AND ([Lines].[UseByDate] = [WMS_ProdWHBatchBin].[UseByDate] OR ([Lines].[UseByDate] IS NULL AND [WMS_ProdWHBatchBin].[UseByDate] IS NULL))
            AND ([Lines].[MfgDate] = [WMS_ProdWHBatchBin].[MfgDate] OR ([Lines].[MfgDate] IS NULL AND [WMS_ProdWHBatchBin].[MfgDate] IS NULL))
        WHERE [WMS_ProdWHBatchBin].[BinLocationID] = @DispatchBinID
    END
    ELSE
        UPDATE [WMS_ProdWHBatchBin] SET [ReservedQty] = [ReservedQty] + [Lines].[SOHQuantity]
        FROM [WMS_ProdWHBatchBin] INNER JOIN (
            SELECT SUM([SOHQtyShipped]) AS [SOHQuantity], [ProdWHBatchBinID] FROM [SalesOrderBatchDetail]
            WHERE [SalesOrderID] = @SalesOrderID AND [ProdWHBatchBinID] > 0 GROUP BY [ProdWHBatchBinID]) AS [Lines] ON [Lines].[ProdWHBatchBinID] = [WMS_ProdWHBatchBin].[ID]
    FETCH NEXT FROM SlipOrders INTO @SalesOrderID, @DispatchBinID
END
CLOSE SlipOrders
DEALLOCATE SlipOrders
UPDATE [SalesOrder] SET [OperationalStatusID] = ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 5), [OperationalStatusID]), [LastUpdated] = GETDATE()
WHERE [BulkPickSlipID] = @BulkPickSlipID AND [OperationalStatusID] NOT IN (SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 8)
UPDATE [SalesOrderBulkSlip] SET [StatusID] = ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'SALES_ORDER_PHYSICAL_STATUS' AND [NumField1] = 5), [StatusID]), [LastUpdated] = GETDATE()
WHERE [ID] = @BulkPickSlipID
GO

-- ---------------------------------------------------------------- A manifest emptied (clsTMS_Manifest.RemoveAllConsignmentFromManifest)
-- Every line taken off the manifest as clsTMS_Manifest.GetSQL_RemoveAnyStatusTrackingFromManifest
-- takes one off: the planning records its lines lead to, and the next legs planned from them, go;
-- each line's previous planning record opens again (not out, proposed or actual) with the status
-- the line's manifest type and status give (TRACKING_STATUS and TRACKING_LOCATION by their enum
-- values); the lines and their transport package links go, and the manifest shows the change.
CREATE PROCEDURE [dbo].[RemoveTrackingFromManifest] @ManifestID bigint
AS
DECLARE @PickupLocationID bigint
DECLARE @PickupStatusID bigint
DECLARE @ReadyStatusID bigint
DECLARE @ActiveStatusID bigint
SET @PickupLocationID = (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_LOCATION' AND [NumField1] = 1)
SET @PickupStatusID = (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] = 1)
SET @ReadyStatusID = (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] = 3)
SET @ActiveStatusID = (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] = 5)
DELETE FROM [TMS_ConsignmentPlanning] WHERE [ID] IN (SELECT [NextPlanningID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID AND [NextPlanningID] > 0)
DELETE FROM [TMS_ManifestLine] WHERE [PrevPlanningID] IN (SELECT [NextPlanningID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID AND [NextPlanningID] > 0)
UPDATE [PRV] SET [OutActualFlag] = 0, [OutProposedFlag] = 0, [LastMovementDate] = GETDATE(),
    [StatusID] = CASE WHEN [PRV].[LocationReferenceTypeID] = @PickupLocationID THEN @PickupStatusID
                      WHEN [PRV].[StatusID] IN (SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS' AND [NumField1] = 90) THEN [PRV].[StatusID]
                      WHEN [MTRK].[ManifestType] IN (11, 12) THEN @ReadyStatusID
                      WHEN [MTRK].[ManifestType] IN (14, 15, 16, 17) THEN ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'TRACKING_STATUS'
                          AND [NumField1] = CASE [MTRK].[ManifestType] WHEN 17 THEN 91 WHEN 14 THEN 92 WHEN 15 THEN 93 ELSE 94 END), [PRV].[StatusID])
                      WHEN [MTRK].[LineStatusID] = @ActiveStatusID THEN @ReadyStatusID
                      WHEN [MTRK].[ManifestType] = 10 THEN @ReadyStatusID
                      ELSE [PRV].[StatusID] END,
    [RemovedFromActiveManifestFlag] = CASE WHEN [MTRK].[LineStatusID] = @ActiveStatusID THEN 1 ELSE [PRV].[RemovedFromActiveManifestFlag] END
FROM [TMS_ConsignmentPlanning] AS [PRV] INNER JOIN [TMS_ManifestLine] AS [MTRK] ON [PRV].[ID] = [MTRK].[PrevPlanningID]
WHERE [MTRK].[ManifestID] = @ManifestID
DELETE FROM [TMS_TransportPackageManifestLine] WHERE [ManifestLineID] IN (SELECT [ID] FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID)
DELETE FROM [TMS_ManifestLine] WHERE [ManifestID] = @ManifestID
UPDATE [TMS_Manifest] SET [LastUpdated] = GETDATE() WHERE [ID] = @ManifestID
GO

-- ---------------------------------------------------------------- A customer order despatched once its labels are verified (the server's queue, clsServerQueue.ProcessLabelVerification)
-- As the queue's despatch of a picked order (clsCustomerOrder.DespatchOrder): each batch line's
-- shipped stock taken out of where it stands (the order's dispatch bin once picked there, else the
-- batch line's own row) in the bin, batch and warehouse, with a despatch transaction
-- (StockTransType.STOCKDESPATCH, 2); the order Despatched (CUSTOMER_ORDER_PHYSICAL_STATUS 6), or
-- In transit (9) when it needs delivery, by the user. The last two arguments (the queue passes 1
-- and 0) are not used: no caller says what they change.
CREATE PROCEDURE [dbo].[DespatchCustOrder] @CustomerOrderID bigint, @UserID bigint, @Option1 int = 0, @Option2 int = 0
AS
DECLARE @DispatchBinID bigint
SELECT @DispatchBinID = CASE WHEN ISNULL([WasPicked], 0) = 1 THEN ISNULL([DispatchBinID], 0) ELSE 0 END FROM [CustomerOrder] WHERE [ID] = @CustomerOrderID
DECLARE @Lines TABLE ([BatchBinID] bigint, [SOHQty] decimal(18,6), [Qty] decimal(18,6), [LineID] bigint, [PackageID] bigint)
INSERT INTO @Lines ([BatchBinID], [SOHQty], [Qty], [LineID], [PackageID])
SELECT CASE WHEN @DispatchBinID > 0 THEN ISNULL((SELECT MIN([Dsp].[ID]) FROM [WMS_ProdWHBatchBin] AS [Dsp] WHERE [Dsp].[BinLocationID] = @DispatchBinID
            AND [Dsp].[PrincipalID] = [Bin].[PrincipalID] AND [Dsp].[WarehouseID] = [Bin].[WarehouseID] AND [Dsp].[ProductID] = [Bin].[ProductID]
            AND [Dsp].[Serial_Batch] = [Bin].[Serial_Batch] AND [Dsp].[GradeID] = [Bin].[GradeID] AND [Dsp].[StockNotesID] = [Bin].[StockNotesID]
            AND ([Dsp].[UseByDate] = [Bin].[UseByDate] OR ([Dsp].[UseByDate] IS NULL AND [Bin].[UseByDate] IS NULL))
            AND ([Dsp].[MfgDate] = [Bin].[MfgDate] OR ([Dsp].[MfgDate] IS NULL AND [Bin].[MfgDate] IS NULL))), [Bin].[ID]) ELSE [Bin].[ID] END,
       [D].[SOHQtyShipped], [D].[QtyShipped], [D].[CustomerOrderLineID], [D].[PackageID]
FROM [CustomerOrderBatchDetail] AS [D] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [D].[ProdWHBatchBinID]
WHERE [D].[CustomerOrderID] = @CustomerOrderID AND [D].[SOHQtyShipped] <> 0
INSERT INTO [WMS_StockTransaction] ([PrincipalID], [ProductID], [WarehouseID], [BinLocationID], [Serial_Batch], [GradeID], [Qty], [TransactionQty], [TransactionDate], [TransactionType],
    [DocumentDate], [ReferenceID], [ReferenceDetailLineID], [Reference], [UserID], [UOMID], [UseByDate], [MfgDate], [StockNotesID], [PackageID])
SELECT [Bin].[PrincipalID], [Bin].[ProductID], [Bin].[WarehouseID], [Bin].[BinLocationID], [Bin].[Serial_Batch], [Bin].[GradeID], -[L].[SOHQty], -[L].[Qty], GETDATE(), 2,
    GETDATE(), @CustomerOrderID, [L].[LineID], [CO].[OrderNo], @UserID, [COL].[ProductUOMID], [Bin].[UseByDate], [Bin].[MfgDate], [Bin].[StockNotesID], [L].[PackageID]
FROM @Lines AS [L] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [L].[BatchBinID]
INNER JOIN [CustomerOrderLine] AS [COL] ON [COL].[ID] = [L].[LineID] INNER JOIN [CustomerOrder] AS [CO] ON [CO].[ID] = @CustomerOrderID
UPDATE [WMS_ProdWHBatchBin] SET [SOHQty] = [SOHQty] - (SELECT SUM([SOHQty]) FROM @Lines AS [L] WHERE [L].[BatchBinID] = [WMS_ProdWHBatchBin].[ID]), [LastMovement] = GETDATE()
WHERE [ID] IN (SELECT [BatchBinID] FROM @Lines)
UPDATE [WMS_ProdWHBatch] SET [SOHQty] = [SOHQty] - (SELECT SUM([L].[SOHQty]) FROM @Lines AS [L] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [L].[BatchBinID]
        WHERE [Bin].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] AND [Bin].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] AND [Bin].[ProductID] = [WMS_ProdWHBatch].[ProductID]
          AND [Bin].[Serial_Batch] = [WMS_ProdWHBatch].[Serial_Batch] AND [Bin].[GradeID] = [WMS_ProdWHBatch].[GradeID]
          AND ([Bin].[UseByDate] = [WMS_ProdWHBatch].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [WMS_ProdWHBatch].[UseByDate] IS NULL))
          AND ([Bin].[MfgDate] = [WMS_ProdWHBatch].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [WMS_ProdWHBatch].[MfgDate] IS NULL)))
WHERE EXISTS (SELECT 1 FROM @Lines AS [L] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [L].[BatchBinID]
        WHERE [Bin].[PrincipalID] = [WMS_ProdWHBatch].[PrincipalID] AND [Bin].[WarehouseID] = [WMS_ProdWHBatch].[WarehouseID] AND [Bin].[ProductID] = [WMS_ProdWHBatch].[ProductID]
          AND [Bin].[Serial_Batch] = [WMS_ProdWHBatch].[Serial_Batch] AND [Bin].[GradeID] = [WMS_ProdWHBatch].[GradeID]
          AND ([Bin].[UseByDate] = [WMS_ProdWHBatch].[UseByDate] OR ([Bin].[UseByDate] IS NULL AND [WMS_ProdWHBatch].[UseByDate] IS NULL))
          AND ([Bin].[MfgDate] = [WMS_ProdWHBatch].[MfgDate] OR ([Bin].[MfgDate] IS NULL AND [WMS_ProdWHBatch].[MfgDate] IS NULL)))
UPDATE [WMS_ProdWH] SET [SOHQty] = [SOHQty] - (SELECT SUM([L].[SOHQty]) FROM @Lines AS [L] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [L].[BatchBinID]
        WHERE [Bin].[PrincipalID] = [WMS_ProdWH].[PrincipalID] AND [Bin].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [Bin].[ProductID] = [WMS_ProdWH].[ProductID])
WHERE EXISTS (SELECT 1 FROM @Lines AS [L] INNER JOIN [WMS_ProdWHBatchBin] AS [Bin] ON [Bin].[ID] = [L].[BatchBinID]
        WHERE [Bin].[PrincipalID] = [WMS_ProdWH].[PrincipalID] AND [Bin].[WarehouseID] = [WMS_ProdWH].[WarehouseID] AND [Bin].[ProductID] = [WMS_ProdWH].[ProductID])
UPDATE [CustomerOrder] SET [OperationalStatusID] = ISNULL((SELECT [ID] FROM [Param] WHERE [Param] = 'CUSTOMER_ORDER_PHYSICAL_STATUS'
        AND [NumField1] = CASE WHEN [CustomerOrder].[DeliveryRequired] = 1 THEN 9 ELSE 6 END), [OperationalStatusID]),
    [DespatchDate] = GETDATE(), [LastUserID] = @UserID, [LastUpdated] = GETDATE()
WHERE [ID] = @CustomerOrderID
GO

-- A UTC time in a time zone's local time (the reverse of clsTimeZone.GetDateInUTC): its offset in
-- minutes, plus an hour inside one of its daylight saving periods when the zone uses them.
CREATE FUNCTION [dbo].[ConvertFromUTCDate] (@Date datetime, @TimeZoneID bigint, @Offset int, @DSTUsedFlag int)
RETURNS datetime
AS
BEGIN
    RETURN DATEADD(minute, @Offset + CASE WHEN @DSTUsedFlag = 1 AND EXISTS (SELECT 1 FROM [TimeZoneDSTDate] WHERE [TimeZoneID] = @TimeZoneID
        AND [StartDate] <= DATEADD(minute, @Offset, @Date) AND [EndDate] > DATEADD(minute, @Offset, @Date)) THEN 60 ELSE 0 END, @Date)
END
GO
