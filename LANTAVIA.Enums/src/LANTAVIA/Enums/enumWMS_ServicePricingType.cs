/*
 * Three service pricing kinds numbered from 1, so the default zero names no member.
 */
namespace LANTAVIA.Enums;

public enum enumWMS_ServicePricingType
{   
    Warehouse_Services  = 1,
    Transport_Services  = 2,
    Freight_Cost        = 3
}
