/*
 * Assigns a fixed integer code to each pricing and costing charge, so a code can be stored and
 * compared as a number and read back as a named member. The first list sets each value once. The
 * alias list after it adds no new number and only gives callers other names for existing codes, so
 * several names can stand for one value. The final list adds new values in one unbroken run from
 * 4531 to 4594. Because aliases share values, comparisons, switch cases and casts treat them as
 * the same code, and which of its names a shared value formats to is not fixed.
 */
namespace LANTAVIA.Enums;

/// <summary>
/// Codes fall in bands by number: 100s main transport, 1000s consignment charges, 2000s line
/// charges, 3000s generic TMS charges, 4500s onforwarding, 10000s contractor costing, 21000s
/// warehouse; values are explicit, so never renumber an existing member.
/// </summary>
public enum enumInternalPricingCode
{
    /// <summary>
    /// Zero is the default for an unset field, so an uninitialised code reads as Undefined; NotSet
    /// below names the same value.
    /// </summary>
    Undefined = 0,
    /// <summary>
    /// Main transport runs 100 to 103 and leaves 104 to 199 free. IPC_GENERAL and Fixed_100 both
    /// alias 100, and IPC_FUEL_DELIVERY and IPC_VALUE_ADDED_COST alias 102 and 103.
    /// </summary>
    Transport_Main_GeneralFreight                    = 100,
    Transport_Main_Pricing_Flexible                  = 101,
    Transport_Main_Pricing_FuelDelivery              = 102,
    Transport_Main_Pricing_ValueAddedCost            = 103,

    /// <summary>
    /// Consignment charges run without a gap from 1000 to 1023, so 1024 to 1029 are free before the
    /// fuel delivery run starts at 1030.
    /// </summary>
    Transport_Con_ConsignmentBasic                   = 1000,
    Transport_Con_CubicMetreConversion               = 1001,
    Transport_Con_Minimum                            = 1002,
    Transport_Con_DeStuff_20                         = 1003,
    Transport_Con_DeStuff_40                         = 1004,
    Transport_Con_ExcessWeight                       = 1005,
    Transport_Con_Futile_Pickup                      = 1006,
    Transport_Con_Pallet_Hand_Unload                 = 1007,
    Transport_Con_Handling                           = 1008,
    Transport_Con_Hourly                             = 1009,
    Transport_Con_Pickup_Surcharge                   = 1010,
    Transport_Con_Sameday_Delivery                   = 1011,
    Transport_Con_Semi_Hour                          = 1012,
    Transport_Con_Tail_Lift                          = 1013,
    Transport_Con_Waiting_Time                       = 1014,
    Transport_Con_Warehouse_Pickup                   = 1015,
    Transport_Con_Wrap_Charge                        = 1016,
    Transport_Con_CartonHandling                     = 1017,
    Transport_Con_PalletHandling                     = 1018,
    Transport_Con_AutoExtraChargePerConsignment      = 1019,
    Transport_Con_FuelLevy                           = 1020,
    /// <summary>
    /// Lacks the Con part of its neighbours' names but sits in the unbroken consignment run at
    /// 1021, so its number, not its name, places it in its band.
    /// </summary>
    Transport_Agreed_Fuel_Price                      = 1021,
    /// <summary>
    /// The two members below share a prefix but differ by suffix, one fixed and automatic, the
    /// other a percentage.
    /// </summary>
    Transport_Con_MimetroChargeAuto                    = 1022,
    Transport_Con_MimetroChargePercent                 = 1023, 

    /// <summary>
    /// This band skips 1033 and 1034; a new fuel delivery code can take either without colliding.
    /// </summary>
    Transport_FuelDeliv_RateChart                    = 1030,
    Transport_FuelDeliv_Receiver_SenderDepot         = 1031,
    Transport_FuelDeliv_Receiver_FuelPrice           = 1032,
    Transport_FuelDeliv_Minimum_Delivery             = 1035,

    /// <summary>
    /// Single codes at 1050 and 1060 to 1064 leave 1036 to 1049 and 1051 to 1059 free.
    /// </summary>
    Transport_DG_Surcharge                           = 1050,
    Transport_Book_In_fee                            = 1060,
    Transport_Oversize_Load                          = 1061,
    Transport_BDouble_Charge                         = 1062,
    Transport_BDouble_Hour_Charge                    = 1063,
    Transport_PRIDATRO_DeStuffWrap                       = 1064,

    /// <summary>
    /// Stands alone at 1070; the aliases AdditionalPostcode_1070 and ExcessWeightMultiplier name
    /// this same value.
    /// </summary>
    Transport_Excess_Weight_Multiplier               = 1070,

    /// <summary>
    /// Starts a run at 1100 that leaves 1101 to 1108 and 1111 to 1114 free, then runs 1115 to 1123
    /// without a gap.
    /// </summary>
    Transport_Consolidated_Con_Minimum               = 1100,
    Transport_Con_Home_Delivery                      = 1109, //(Will cover delivery only & destuff)
    Transport_Con_Home_Delivery_Install              = 1110, //(Will cover delivery, destuff & install)
    Transport_Con_Full_Truck_Load                    = 1115,
    Transport_Con_PickupFee                          = 1116,
    Transport_Con_DeliveryFee                        = 1117,
    Transport_Con_LineHaul                           = 1118,
    Transport_OverDimensions                         = 1119,
    Transport_Con_Tail_Lift_Delivery                 = 1120,
    Transport_Con_Tail_Lift_Pickup                   = 1121,
    Transport_Con_Side_Loader_Delivery               = 1122,
    Transport_Con_Side_Loader_Pickup                 = 1123,

    /// <summary>
    /// Line charges run 2000 to 2004; the aliases OverHeight_2000, Recharge_2002,
    /// Supplementary_2003 and SupplementaryAfterMargin_2004 reuse these numbers.
    /// </summary>
    Transport_Line_CubicMetreConversion              = 2000,
    Transport_Line_CubicCharge                       = 2001,
    Transport_Line_FullTruckLoad                     = 2002,
    Transport_Line_Semi_Load                         = 2003,
    Transport_Line_Single_Trailer                    = 2004,

    TMS_GenericCharge_ApplyToConsignment             = 3000,
    TMS_GenericCharge_ManualToConsignment            = 3001,
    TMS_GenericCharge_AutoSingleOnlyToConsignment    = 3002,
    TMS_GenericCharge_ManualSingleOnlyToConsignment  = 3003,
    TMS_GenericCharge_ManualToConsignment_Percent    = 3004,

    /// <summary>
    /// Override codes skip 3102, so 3103 comes straight after 3101 and 3102 is free.
    /// </summary>
    TMS_GenericCharge_OverridePricesOnConsignment     = 3100,
    TMS_GenericCharge_OverridePricesOnConsignmentAuto = 3101,
    TMS_GenericCharge_CalculateLikeMain               = 3103,

    /// <summary>
    /// Onforwarding codes step by ten from 4500, but the next step, 4540, is already
    /// TransportDefault in the run at the end, and every value from 4531 to 4594 is taken.
    /// </summary>
    Transport_Onforwarding_General_Freight           = 4500,
    Transport_Onforwarding_MinimumCharge             = 4510,
    Transport_Onforwarding_BasicCharge               = 4520,
    Transport_Onforwarding_Cubic                     = 4530,

    /// <summary>
    /// Sits at 201, outside the 100s band of main transport codes, so range checks on the 100s
    /// should not assume all codes there are main ones.
    /// </summary>
    Transport_Invoice_Minimum                        = 201,

    /// <summary>
    /// From here on the names describe contractor and subcontractor costing rather than customer
    /// charges.
    /// </summary>
    Transport_Contractor_Main_Costing                = 10000,
    Transport_ChargeZone_Contractor_Proportion       = 10001,
    Transport_Contractor_Commission_Percentage       = 10002,
    Transport_Contractor_Piece_Rate                  = 10003,
    Transport_Contractor_Basic_Charge                = 10004,
    Transport_Contractor_ConMinimum_Charge           = 10005,
    Transport_Contractor_CheapestOfMany              = 10006,
    Transport_Cost_CubicMetreConversion              = 10007,
    Transport_Cost_SubcontractorTripRate             = 10008,
    /// <summary>
    /// 10009 is skipped, so the contractor costing run ends at 10010 with one free number just
    /// below it.
    /// </summary>
    Transport_SalesOrder_Auto_Freight                = 10010,

    /// <summary>
    /// Onforwarding costing has its own 20000 band, apart from the 4500s onforwarding charges, with
    /// 20001 to 20004 free.
    /// </summary>
    Transport_Costing_Onforwarding_General           = 20000,
    Transport_Costing_Onforwarding_Basic             = 20005,

    /// <summary>
    /// Warehouse codes run 21000 to 21008 with no gap; 21008 is the highest value in the enum.
    /// </summary>
    Warehouse_Basic_Charge                           = 21000,
    Warehouse_Cust_Order_Minimum                     = 21001,
    Warehouse_Cost_Subcontractor_Minimum             = 21002,
    Warehouse_Cost_Subcontractor_Rate                = 21003,
    Warehouse_Cost_Subcontractor_Basic               = 21004,

    /// <summary>
    /// Continues the subcontractor costing run started at 21002 without a gap.
    /// </summary>
    Warehouse_Cost_Subcontractor_Fuel_Levy           = 21005,
    Warehouse_Cost_Subcontractor_Cubic_Conversion    = 21006,
    Warehouse_Cost_Subcontractor_Value_Add           = 21007,
    Warehouse_Cost_Subcontractor_Total               = 21008,
    // Names the callers use for the members above.
    IPC_GENERAL = Transport_Main_GeneralFreight,
    IPC_VALUE_ADDED_COST = Transport_Main_Pricing_ValueAddedCost,
    IPC_FUEL_DELIVERY = Transport_Main_Pricing_FuelDelivery,
    ConsMinimum_1002 = Transport_Con_Minimum,
    /// <summary>
    /// Two aliases share this line; NotSet is 0, the same as Undefined and the default.
    /// </summary>
    CreditConsMinimum_1100 = Transport_Consolidated_Con_Minimum, NotSet = Undefined,
    WhseDeliveryCharge_3100 = TMS_GenericCharge_OverridePricesOnConsignment,
    WhseCollectCharge_3101 = TMS_GenericCharge_OverridePricesOnConsignmentAuto,
    HandUnload_1007 = Transport_Con_Pallet_Hand_Unload,
    DELIVERY_DISTANCE_MILES_4530 = Transport_Onforwarding_Cubic,
    PER_KILOMETERS_EXT_CHARGE_4500 = Transport_Onforwarding_General_Freight,
    /// <summary>
    /// TailLift, TailLift_1013 and Transport_Con_Tail_Lift are all 1013. The delivery, pickup and
    /// side loader codes likewise have two or three names each.
    /// </summary>
    Excess_Dimensions_Charge_1119 = Transport_OverDimensions, TailLift = Transport_Con_Tail_Lift,
    TailLiftDelivery = Transport_Con_Tail_Lift_Delivery,
    TailLiftPickup = Transport_Con_Tail_Lift_Pickup,
    SideLoadPickup = Transport_Con_Side_Loader_Pickup,
    SideLoadDelivery = Transport_Con_Side_Loader_Delivery,
    HandUnload = Transport_Con_Pallet_Hand_Unload, OversizeLoad = Transport_Oversize_Load,
    TailLift_Pickup = Transport_Con_Tail_Lift_Pickup,
    SideLoader_Pickup = Transport_Con_Side_Loader_Pickup,
    TailLift_Delivery = Transport_Con_Tail_Lift_Delivery,
    SideLoader_Delivery = Transport_Con_Side_Loader_Delivery,
    /// <summary>
    /// Fixed_100 and IPC_GENERAL are both 100, so either tests equal to the other.
    /// </summary>
    Fixed_100 = Transport_Main_GeneralFreight,
    /// <summary>
    /// The numeric suffix on each alias equals its value. FuelLevy_1019 is 1019,
    /// Transport_Con_AutoExtraChargePerConsignment, while Transport_Con_FuelLevy is 1020 and is
    /// named by TMSFuelLevy below.
    /// </summary>
    FuelLevy_1019 = Transport_Con_AutoExtraChargePerConsignment,
    ConReweigh_1022 = Transport_Con_MimetroChargeAuto,
    ConQuantityCharge_1023 = Transport_Con_MimetroChargePercent,
    ConOutfoldCharge_3000 = TMS_GenericCharge_ApplyToConsignment,
    CasingCharge_3002 = TMS_GenericCharge_AutoSingleOnlyToConsignment,
    ConSaveCharge_3001 = TMS_GenericCharge_ManualToConsignment,
    ConStorageCharge_3003 = TMS_GenericCharge_ManualSingleOnlyToConsignment,
    PopulateFromRepeating_3004 = TMS_GenericCharge_ManualToConsignment_Percent,
    Book_In_Charge_1060 = Transport_Book_In_fee, Oversize_Charge_1061 = Transport_Oversize_Load,
    EPODCharge_1001 = Transport_Con_CubicMetreConversion,
    OverHeight_2000 = Transport_Line_CubicMetreConversion,
    FreightType_1050 = Transport_DG_Surcharge, Dayrate_1017 = Transport_Con_CartonHandling,
    FreightProdOrTypeCharge_1003 = Transport_Con_DeStuff_20,
    PriceEntryByCost_1004 = Transport_Con_DeStuff_40,
    DriverDelTime_1006 = Transport_Con_Futile_Pickup,
    OverweightWarning_1008 = Transport_Con_Handling,
    GMLoadDescCharge_1016 = Transport_Con_Wrap_Charge, Collection_1009 = Transport_Con_Hourly,
    FastTrackCharge_1018 = Transport_Con_PalletHandling,
    WaitAndLoadCharge_1010 = Transport_Con_Pickup_Surcharge,
    NoDelCharge_1011 = Transport_Con_Sameday_Delivery,
    NightTransportCharge_1012 = Transport_Con_Semi_Hour, TailLift_1013 = Transport_Con_Tail_Lift,
    TailLiftDeliveryCharge_1120 = Transport_Con_Tail_Lift_Delivery,
    TailLiftPickupCharge_1121 = Transport_Con_Tail_Lift_Pickup,
    SideLoadPickupCharge_1123 = Transport_Con_Side_Loader_Pickup,
    SideLoadDeliveryCharge_1122 = Transport_Con_Side_Loader_Delivery,
    DoNotVary_1014 = Transport_Con_Waiting_Time,
    OncostRate_1015 = Transport_Con_Warehouse_Pickup,
    Recharge_2002 = Transport_Line_FullTruckLoad, Supplementary_2003 = Transport_Line_Semi_Load,
    SupplementaryAfterMargin_2004 = Transport_Line_Single_Trailer,
    RemoteAreaDelivery_1005 = Transport_Con_ExcessWeight,
    AdditionalPostcode_1070 = Transport_Excess_Weight_Multiplier,
    EntrySurcharge_1000 = Transport_Con_ConsignmentBasic,
    InsuranceCharge_1062 = Transport_BDouble_Charge,
    CustomsClearance_1063 = Transport_BDouble_Hour_Charge,
    MXTruckCharge_1064 = Transport_PRIDATRO_DeStuffWrap,
    FUEL_ADDITIONAL_CHARGE_4520 = Transport_Onforwarding_BasicCharge,
    PER_MILES_CHARGE_4510 = Transport_Onforwarding_MinimumCharge,
    PalletsBilled_3103 = TMS_GenericCharge_CalculateLikeMain,
    /// <summary>
    /// TMSFuelLevy is 1020, one above FuelLevy_1019, so the two fuel levy names are different
    /// codes.
    /// </summary>
    TMSFuelLevy = Transport_Con_FuelLevy,
    TransportDefaultCheapestOfMany = Transport_Contractor_CheapestOfMany,
    ExtraCubicConversion = Transport_Con_CubicMetreConversion,
    WaitingTime = Transport_Con_Waiting_Time,
    ExcessWeightMultiplier = Transport_Excess_Weight_Multiplier,
    /// <summary>
    /// OnforwardingMinimum and PER_MILES_CHARGE_4510 are both 4510.
    /// </summary>
    OnforwardingMinimum = Transport_Onforwarding_MinimumCharge,
    // Members the callers use that the list above did not hold.
    IPC_DHL = 4531, IPC_UK_PARCELFORCE = 4532, IPC_DOOR2DOOR = 4533, IPC_AIRFREIGHT = 4534,
    RechargeRate = 4535, FUEL_LEVY_PRICING_CODE = 4536, FUEL_LEVY_PRICING_CHILD_CODE = 4537,
    /// <summary>
    /// TransportDefault is 4540, a different code from the alias TransportDefaultCheapestOfMany,
    /// which is 10006.
    /// </summary>
    TMSTransferDelivery = 4538, TMSTransfer = 4539, TransportDefault = 4540,
    PalletExcessWeight = 4541, OutOfArea = 4542, IslandDelivery = 4543, PalletOverhang = 4544,
    PalletOverhangByWidth = 4545, Onforwarding = 4546, OnforwardingBelow = 4547,
    HomeDelivery = 4548, CostsUsingBasicFreightMatrix = 4549, CostingPercentOfTotal = 4550,
    CostsUsingContractor = 4551, CostsUsingMinimumCostOnZone = 4552,
    CostsUsingContractorOnforwarding = 4553, CostsUsingContractorOnforwardingMinimum = 4554,
    ManifestTripRate = 4555, AIR_PLT_STD = 4556, AIR_OST_STD = 4557, TMSTransferPickup = 4558,
    ExcessWeight = 4559, ExcessCubic = 4560, AdditionalHours = 4561, VolumeDiscount = 4562,
    BasicCharge = 4563, DangerousGoods = 4564, FixedCostPlusPercentage = 4565,
    FixedCostPlusByLine = 4566, BookingFee = 4567, PalletFee = 4568, Surcharges = 4569,
    PalletExchange = 4570, StopRun = 4571, AfterHoursDelivery = 4572, WeekendDelivery = 4573,
    Toll = 4574, Miscellaneous1 = 4575, Miscellaneous2 = 4576, Miscellaneous3 = 4577,
    FlatFee = 4578, TimeSlotPickup = 4579, TimeSlotDelivery = 4580, ResidentialDelivery = 4581,
    AdditionalLabour = 4582, Storage = 4583, Handling = 4584, OnforwardingCharge = 4585,
    OnforwardingInfo = 4586, OnforwardingByQty = 4587, NoCharge = 4588,
    HomeDeliveryPercentage = 4589, Recharge = 4590, TubsCvrs_RM = 4591,
    /// <summary>
    /// The run ends at 4594; no member holds a value from 4595 to 9999.
    /// </summary>
    PRCADDONPRICINGCODE = 4592, SsfLocalMileage = 4593, APPLY_WEIGHT_PRICING = 4594
}
