/*
 * Numbers each dimension that a pricing table can be keyed or configured by, so a stored integer
 * maps to one named member. Each member has its own value with no aliases, so a value formats back
 * to a single name. The first list sets values from 1 to 54 with gaps and some out of order. The
 * list at the end declares None as 0, then numbers new members from 55 to 211 with no gap.
 */
namespace LANTAVIA.Enums;

/// <summary>
/// Values are grouped by meaning, not order: 6 is unused, and 23 to 26 and 49 sit among lower
/// numbers. Keep existing numbers when adding members; the next free value past the highest is 212.
/// None (0), the default, matches no dimension.
/// </summary>
public enum enumPricingTableType
{
    /// <summary>
    /// Lookup keys start at 1; this order differs from value order, since later groups fill 14 to
    /// 22 and 26.
    /// </summary>
    Debtor                  = 1,
    Creditor                = 2,
    ChargeZone              = 3,
    FromDepot               = 4,
    ToDepot                 = 5,
    SenderArea              = 7,
    ReceiverArea            = 8,
    FromZone                = 9,
    ToZone                  = 10,
    Product                 = 11,
    FreightType             = 12,
    TransportMode           = 13,

    /// <summary>
    /// These follow PackageType (22) by value, and ValueAddingType (26) comes just after them.
    /// </summary>
    Sender                  = 23,
    Receiver                = 24,
    CustomerGroup           = 25,

    /// <summary>
    /// These members select calculation options rather than lookup keys such as debtor or zone.
    /// </summary>
    CalculationMethod       = 14,
    ReciprocalPricing       = 15,
    FlatOrCumulative        = 16,
    ValueAddingType         = 26,

    /// <summary>
    /// Resumes the 17 to 22 run that the option group at 14 to 16 broke off.
    /// </summary>
    Principal               = 17,
    TransportContractor     = 18,
    SubContractorZone       = 19,
    BinLocationType         = 20,
    ProductGroup            = 21,
    PackageType             = 22,

    FuelPriceRange          = 27,

    /// <summary>
    /// Runs 28 to 43 in order except ProductStyle, whose 49 comes after DeliveryZone (48).
    /// </summary>
    Driver                  = 28,
    Warehouse               = 29,
    DeliveryCondition       = 30,
    InventoryProduct        = 31,
    UnitOfMeasure           = 32,
    ProductStyle            = 49,
    ChargeItem              = 33,
    Carrier                 = 34,
    RouteCode               = 35,
    LoadType                = 36,
    VehicleType             = 37,
    ServiceCode             = 38,
    TotalCubicRange         = 39,
    ChargeType              = 40,
    ProductType             = 41,
    TotalItemRange          = 42,
    BinClass                = 43,


    /// <summary>
    /// Takes 44 to 46; the run of 47 to 54 below skips only 49, which ProductStyle holds.
    /// </summary>
    PricingGroup            = 44,
    SalesGroup              = 45,
    SubcontractorChargeAccount = 46,


    MicroLabTest            = 47,
    DeliveryZone            = 48,
    Incoterms               = 50,
    SalesOrderExtraCharge   = 51,
    ExtraCharge             = 52,
    OversizeDimension       = 53,
    PalletType              = 54,
    // Members the callers use that the list above did not hold.
    None = 0, DeliveryZoneFrom = 55, DeliveryZoneTo = 56, Commodity = 57,
    ChargeableCommodity = 58, ChargeableProduct = 59, RatingItem = 60,
    PricingType_ChargeType_Link = 61, ChargingUOM = 62, ERTItemizationBP_32 = 63,
    PickupDeliveryArea = 64, ZONES_NA = 65, PricingTable_ConsignmentOrderType = 66,
    PricingTable_JobType = 67, PricingTable_DeliveryOrderType = 68,
    PricingTable_CalculationOrder = 69, PricingTable_ProductSpecific = 70, QuantityBreaks = 71,
    /// <summary>
    /// The leading underscore is part of each name, so Enum.Parse needs it; for example, _Action
    /// parses to 72.
    /// </summary>
    _Action = 72, _SellMarkupBusinessType = 73, _ServiceUOM = 74, ServiceLocationOccurance = 75,
    _TimesActive = 76, _DateFromToActive = 77, _DaysActive = 78, _Personnel = 79,
    _TransportCostMetro = 80, _TransportCostMetroTotalItems = 81, EscalationAndInflation = 82,
    /// <summary>
    /// Similar names are separate members with their own numbers: DeliveryZone is 48,
    /// DeliveryZoneFrom 55, DeliveryZoneTable_From 85 and FromDeliveryZone 89, so code must match
    /// the exact member.
    /// </summary>
    Commodity_Cube_Conversions = 83, TransportDeliveryzone_To = 84, DeliveryZoneTable_From = 85,
    BestRoute = 86, ExternalServiceType = 87, CarrierInfoProvider = 88, FromDeliveryZone = 89,
    ToDeliveryZone = 90, CarrierService = 91, Service = 92, WeightRange = 93, QuantityRange = 94,
    DistanceRange = 95, TimeRange = 96, ChargeZoneAddress = 97, ChargeZoneWarehouse = 98,
    PickupDeliveryAreaWarehouse = 99, ServiceProviderID = 100, RouteHeader = 101,
    BusinessPartners = 102, BusinessPartnerAddress = 103, BusinessPartnerChargeZone = 104,
    BusinessPartnerDeliveryArea = 105, BusinessPartnerStorageArea = 106, AllowanceType = 107,
    /// <summary>
    /// Warehouse2 is 108 and a separate dimension from Warehouse, which is 29.
    /// </summary>
    Warehouse2 = 108, RouteDetail = 109, HubType1 = 110, ConsignmentType = 111,
    RunSheetCode = 112, MovementVehicleType = 113, POTYPE = 114, TurnAroundTimeCode = 115,
    SaleType = 116, TermsOfPayment = 117, ContractType = 118, ServiceType = 119,
    ServiceGroup = 120, AccountingRow = 121, DocumentType = 122, CurrencyType = 123,
    BalanceDocumentType = 124, CreditorType = 125, MovementVehicleParamValueList = 126,
    PODeliveryMethod = 127, LocationType = 128, DOType = 129, LostDamageSeverityType = 130,
    DelType = 131, PickupPriority = 132, JobStatusType = 133, ACCOUNTING_ROW_2 = 134,
    ImportStatusOverride = 135, TMS_CU_TYPE_IDS = 136, IDProofType = 137, PersonBasis = 138,
    PO_Task_LIST = 139, TaxCode = 140, ServiceLevel = 141, CreditorExpense = 142,
    DeliveryRoute = 143, CollectingDepot = 144, DeliveryDepot = 145, PickupDeliverySubZone = 146,
    FromSenderReceiver = 147, ToSenderReceiver = 148, MovementVehicleTypeID = 149,
    ConsignmentZone = 150, PostCodeZoneGroup = 151, CollectionMethod = 152,
    PricingTable_Client = 153, PricingTable_ChargeMovement = 154, PricingTable_ChargeTime = 155,
    PricingTable_Destination = 156, PricingTable_ChargingMethod = 157,
    PricingTable_ChargingUnit = 158, DBH_From = 159, DBH_To = 160, ToWarehouse = 161,
    _PriceGroupBuy = 162, _PriceGroupSell = 163, _PriceGroupTransportBuy = 164, _BuyMarkup = 165,
    _BuySell = 166, _BuySellAccount = 167, _SellMarkupAccount = 168, _SellMarkupBuy = 169,
    _BuyMarkupBuy = 170, _BuySellBuy = 171, _BuySellAccountBuy = 172, _MetroBBP = 173,
    _Servicelocation = 174, _ContentGroup = 175, _Supplier = 176, _VehicleMakeModel = 177,
    _VehicleClass = 178, _Frequency = 179, _Client = 180, _VATCode = 181, _Territory = 182,
    _Zone = 183, _ZoneType = 184, _ScheduledStockOrder = 185, _SharedTimes = 186,
    _SharedDays = 187, _FixedTime = 188, _WarehouseType = 189, _MetroContainerHire = 190,
    _ZoneToZoneTAT = 191, _MetroBBPCapacity = 192, _PODType = 193, _MetroBBPTotalCBM = 194,
    Inflation_ItemFromField = 195, Inflation_LookupFromItem = 196, Destination = 197,
    DateOfOrderLine = 198, ProductCode = 199, SubcontractorTable = 200, ServiceGroupTable = 201,
    COMMODITY_CODE = 202, WeightBandRuleBP_16 = 203, ExtraChargesCalcMethod = 204,
    ExtraChargesCumulative = 205, CustomGroup = 206, Priority = 207, Route = 208,
    /// <summary>
    /// Closes the unbroken run at 211. Route (208) here is separate from RouteCode (35),
    /// RouteHeader (101) and DeliveryRoute (143).
    /// </summary>
    ExtraChargeType = 209, Container = 210, StorageType = 211
}
