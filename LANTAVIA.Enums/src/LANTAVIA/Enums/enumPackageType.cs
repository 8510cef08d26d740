/*
 * Package kinds numbered 0 to 4, with Undefined as the zero default.
 */
namespace LANTAVIA.Enums;

public enum enumPackageType
{
    Undefined               = 0,    
    Carton                  = 1,
    MixedCarton             = 2,
    StoreReadyPallet        = 3,
    FloorReadyPallet        = 4,
}
