/// <summary>
/// Reading sources are numbered 1–13 with no gaps; 0, the default, has no name.
/// </summary>
public enum eOdomReadingType
{
    Initial = 1,
    VehicleReading = 2,
    FuelTransaction = 3,
    Manifest = 4,
    JobStart = 5,
    JobEnd = 6,
    TyreInspection = 7,
    TyreOn = 8,
    TyreOff = 9,
    SalesOrder = 10,
    OdometerInstall = 11,
    OdometerRetire = 12,
    Import = 13,
}
