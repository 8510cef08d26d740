/*
 * Classes a service code as warehouse, transport or freight cost, numbered 1 to 3.
 */
namespace LANTAVIA.Enums
{
    public enum eServiceCodeType
    {
        Warehouse_Services = 1,
        Transport_Services = 2,
        Freight_Cost = 3,
    }
}
