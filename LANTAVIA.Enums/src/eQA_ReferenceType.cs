/// <summary>
/// Numbers what a QA record refers to: products, batch cards, work centres and shifts, then
/// transport events from 21 on. Invalid is zero and so is the default.
/// </summary>
public enum eQA_ReferenceType
{
    Invalid                     = 0,
    Product                     = 1,
    BatchCardStart              = 2,
    BatchCardFinish             = 3,
    WorkCentreShiftStart        = 4,
    WorkCentreShiftFinish       = 5,
    ProductIntervalReadings     = 6,
    /// <summary>
    /// WorkCentreIntervalChecks is 10 though it is declared before 7 to 9; the values are set
    /// explicitly, so declaration order does not matter.
    /// </summary>
    WorkCentreIntervalChecks    = 10,
    ProductShiftStart           = 7,
    ProductShiftFinish          = 8,
    ProductBatchIssue           = 9,
    PositiveRelease             = 11,
    /// <summary>
    /// EquipmentProductionTests jumps to 20, which leaves 12 to 19 unassigned.
    /// </summary>
    EquipmentProductionTests    = 20,

    //TMS related
    DownTime                    = 21,   // Down Time
    FatigueManagement           = 22,    // Def_Man_Form Code
    /// <summary>
    /// 23 is unused; DriverStartManifest takes 24.
    /// </summary>
    DriverStartManifest         = 24,
    DriverCompleteManifest      = 25,
    ShiftStart                  = 26,
    ShiftEnd                    = 27,
    StockOrder                  = 28,
    // Members the callers use that the list above did not hold.
    Manifest = 29, Completion = 30, Departure = 31, Arrival = 32, VehicleDelivery = 33
}
