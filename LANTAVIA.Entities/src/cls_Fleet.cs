/*
 * Holds one vehicle's record as a flat set of settable properties. These cover identity and
 * registration, links to other records by long ID, dimensions and capacities, odometer figures,
 * and purchase, sale, insurance and compliance dates, plus audit fields. The class has no logic
 * except Clone, which returns a shallow copy. Every string starts empty and every DateTime starts
 * at DateTime.MinValue, so a fresh instance has no null strings.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_Fleet
{
    public long ID { get; set; }
    public string FleetNo { get; set; } = "";
    public string RegistrationNo { get; set; } = "";
    public long VehicleTypeID { get; set; }
    public long VehicleMakeID { get; set; }
    public long VehicleModelID { get; set; }
    public string AccessoryEquipment { get; set; } = "";
    public long FleetStatusID { get; set; }
    public long RegisteredStateID { get; set; }
    /// <summary>
    /// DateTime is a value type, so an unset date reads as DateTime.MinValue rather than null, and
    /// code that tests for "no date" has to compare against MinValue.
    /// </summary>
    public DateTime InServiceDate { get; set; }
    public DateTime OutServiceDate { get; set; }
    public int YearFirstRegistered { get; set; }
    public int GCM { get; set; }
    public int GVM { get; set; }
    public int YearManufacture { get; set; }
    public string ChassisNo { get; set; } = "";
    public string EngineNoOnBlock { get; set; } = "";
    public string EngineModelSeries { get; set; } = "";
    public int Tare { get; set; }
    public long FuelTypeID { get; set; }
    public int PalletCapacity { get; set; }
    public DateTime LastOdometerReading { get; set; }
    public long OdometerIndicated { get; set; }
    public long OdometerActual { get; set; }
    public long OdometerReadingTypeID { get; set; }
    public int AverageKM { get; set; }
    public long OwningBranchID { get; set; }
    public long OperatingBranchID { get; set; }
    public int FuelCapacity { get; set; }
    /// <summary>
    /// Body sizes and capacities are decimal while PurchasePrice, SalePrice and InsuranceValue are
    /// double, so arithmetic that mixes them needs an explicit cast.
    /// </summary>
    public decimal BodySizeInternalLength { get; set; }
    public decimal BodySizeInternaHeight { get; set; }
    public decimal BodySizeInternaWidth { get; set; }
    public decimal CubicCapacity { get; set; }
    public decimal WeightCapacity { get; set; }
    public decimal LitreCapacity { get; set; }
    public long EngineMakeID { get; set; }
    public int HorsePower { get; set; }
    public long OpeningIndicatedOdometer { get; set; }
    public long OpeningActualOdometer { get; set; }
    public DateTime PurchaseDate { get; set; }
    public double PurchasePrice { get; set; }
    public long GL_Location { get; set; }
    public long GL_CostCentreID { get; set; }
    public long GL_AccountID { get; set; }
    public DateTime RegistrationDueDate { get; set; }
    public DateTime TankLicenceDueDate { get; set; }
    public string TankLicenceNo { get; set; } = "";
    public DateTime SaleDate { get; set; }
    public double SalePrice { get; set; }
    public DateTime InsuranceDueDate { get; set; }
    public long InsuranceCompanyID { get; set; }
    public string PolicyNo { get; set; } = "";
    public double InsuranceValue { get; set; }
    public string GPSUnit { get; set; } = "";
    public long OwnerTypeID { get; set; }
    public long OwnerID { get; set; }
    public string LabelNo { get; set; } = "";
    public long OperatingDepotID { get; set; }
    public long LicenseTypeRequiredID { get; set; }
    public DateTime LastUpdated { get; set; }
    public long UpdatedByID { get; set; }
    public DateTime CreatedDate { get; set; }
    public long CreatedByID { get; set; }
    public long CommodityID { get; set; }
    public long UserDef1ID { get; set; }
    public long UserDef2ID { get; set; }
    public long UserDef3ID { get; set; }
    public double AverageKMLitre { get; set; }
    /// <summary>
    /// SleeperEquiped, NHVRAccreditationFlag, MassFlag and MaintenanceFlag have no initializer, so
    /// they start at the default value of YesNoType, not at Yes as cls_FleetLink.Active does.
    /// </summary>
    public YesNoType SleeperEquiped { get; set; }
    public long FleetGroupID { get; set; }
    public long FleetVehicleNo { get; set; }
    public long SalesAreaID { get; set; }
    public long GPSSystemID { get; set; }
    public YesNoType NHVRAccreditationFlag { get; set; }
    public DateTime CertOfFitnessDate { get; set; }
    public DateTime MaintenanceEntryDate { get; set; }
    public DateTime MaintenanceExitDate { get; set; }
    public YesNoType MassFlag { get; set; }
    public DateTime MassEntryDate { get; set; }
    public DateTime MassExitDate { get; set; }
    public DateTime ServiceDueDate { get; set; }
    public DateTime HydrostaticTestingDueDate { get; set; }
    public DateTime VentValveTestingDueDate { get; set; }
    public int CustomerFleet { get; set; }
    public string ExternalVehicleID { get; set; } = "";

    /// <summary>
    /// The underscore-prefixed status members sit beside FleetStatusID, but nothing in this class
    /// fills them or checks them against it, so they stay at 0 and empty until assigned.
    /// </summary>
    public double _FleetStatusNumeric { get; set; }
    public string _FleetStatusCode { get; set; } = "";
    public string _FleetStatusDescription { get; set; } = "";
    public YesNoType MaintenanceFlag { get; set; }
    public bool _AutoNumber { get; set; }

    /// <summary>
    /// MemberwiseClone copies each property as it stands; numeric, date and string properties can
    /// then be reassigned on the copy without affecting the original.
    /// </summary>
    public cls_Fleet Clone() => (cls_Fleet)MemberwiseClone();
}
