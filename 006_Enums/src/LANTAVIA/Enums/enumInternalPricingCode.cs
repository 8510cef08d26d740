namespace LANTAVIA.Enums;

/// <summary>
/// Codes fall in bands by number: 100s main transport, 1000s consignment charges, 2000s line
/// charges, 3000s generic TMS charges, 4500s onforwarding, 10000s contractor costing, 21000s
/// warehouse; values are explicit, so never renumber an existing member.
/// </summary>
public enum enumInternalPricingCode
{
    Undefined = 0,
    Transport_Main_GeneralFreight                    = 100,
    Transport_Main_Pricing_Flexible                  = 101,
    Transport_Main_Pricing_FuelDelivery              = 102,
    Transport_Main_Pricing_ValueAddedCost            = 103,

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

    Transport_DG_Surcharge                           = 1050,
    Transport_Book_In_fee                            = 1060,
    Transport_Oversize_Load                          = 1061,
    Transport_BDouble_Charge                         = 1062,
    Transport_BDouble_Hour_Charge                    = 1063,
    Transport_PRIDATRO_DeStuffWrap                       = 1064,

    Transport_Excess_Weight_Multiplier               = 1070,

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

    TMS_GenericCharge_OverridePricesOnConsignment     = 3100,
    TMS_GenericCharge_OverridePricesOnConsignmentAuto = 3101,
    TMS_GenericCharge_CalculateLikeMain               = 3103,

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
    Transport_SalesOrder_Auto_Freight                = 10010,

    Transport_Costing_Onforwarding_General           = 20000,
    Transport_Costing_Onforwarding_Basic             = 20005,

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
}
