-- LANTAVIA: the tables the jobs read and write, in plain T-SQL, with the seed rows a new database
-- needs to start (language 1 and its formats, the first administrator).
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
    [FlagField1] int NULL, [FlagField2] int NULL, [FlagField3] int NULL, [FlagField4] int NULL,
    [FlagField5] int NULL, [FlagField6] int NULL, [FlagField7] int NULL, [FlagField8] int NULL,
    [FlagField9] int NULL, [FlagField10] int NULL,
    [TextField1] nvarchar(255) NULL, [TextField2] nvarchar(255) NULL, [TextField3] nvarchar(255) NULL,
    [TextField4] nvarchar(255) NULL, [TextField5] nvarchar(255) NULL, [TextField6] nvarchar(255) NULL,
    [TextField7] nvarchar(255) NULL, [TextField8] nvarchar(255) NULL, [TextField9] nvarchar(255) NULL,
    [TextField10] nvarchar(255) NULL, [TextField11] nvarchar(255) NULL, [TextField12] nvarchar(255) NULL,
    [TextField13] nvarchar(255) NULL, [TextField14] nvarchar(255) NULL, [TextField15] nvarchar(255) NULL,
    [DateField1] datetime NULL, [DateField2] datetime NULL, [DateField3] datetime NULL,
    [DateField4] datetime NULL, [DateField5] datetime NULL,
    [Active] int NOT NULL DEFAULT 1,
    [LastUpdated] datetime NULL,
    [UserID] bigint NOT NULL DEFAULT 0
)
GO

CREATE TABLE [Param_ML] (
    [ID] bigint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ParamID] bigint NOT NULL,
    [LanguageID] bigint NOT NULL,
    [Code] nvarchar(100) NULL,
    [Description] nvarchar(255) NULL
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

-- ---------------------------------------------------------------- Security (007_BrataTec)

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

-- ---------------------------------------------------------------- Pricing and preferences (004_DBStructure)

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

-- ---------------------------------------------------------------- System, branches, warehouses, work centres (004_DBStructure)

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
    [WarehouseImage] nvarchar(255) NULL,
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

-- ---------------------------------------------------------------- Custom fields of debtors, creditors and products (004_DBStructure)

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

-- ---------------------------------------------------------------- Server sessions and queue (003_TalleRel, 004 clsServerQueue)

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
