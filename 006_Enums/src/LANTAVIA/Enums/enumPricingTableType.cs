namespace LANTAVIA.Enums;

/// <summary>
/// Values are grouped by meaning, not order: 6 is unused, and 23 to 26 and 49 sit among lower
/// numbers. Keep existing numbers when adding members; the next free value past the highest is 55.
/// No zero member exists, so a default value matches no dimension.
/// </summary>
public enum enumPricingTableType
{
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

    Principal               = 17,
    TransportContractor     = 18,
    SubContractorZone       = 19,
    BinLocationType         = 20,
    ProductGroup            = 21,
    PackageType             = 22,

    FuelPriceRange          = 27,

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


    PricingGroup            = 44,
    SalesGroup              = 45,
    SubcontractorChargeAccount = 46,


    MicroLabTest            = 47,
    DeliveryZone            = 48,
    Incoterms               = 50,
    SalesOrderExtraCharge   = 51,
    ExtraCharge             = 52,
    OversizeDimension       = 53,
    PalletType              = 54
}
