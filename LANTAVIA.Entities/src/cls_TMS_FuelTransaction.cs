/*
 * Holds one fuel purchase: when, where and how it was paid, which driver, vehicle and manifest,
 * odometer readings, litres and the price components. Each of Type, PaymentType, Location, Depot,
 * Driver, Fleet, FuelType and Status has underscore-prefixed code and description companions, and
 * type and status also carry underscore numeric values. No member computes anything, so TotalPrice
 * and DistanceTravelled hold whatever was assigned.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_TMS_FuelTransaction
{
    public long ID { get; set; }
    public long TypeID { get; set; }
    public string TransNumber { get; set; } = "";
    public DateTime TransDate { get; set; }
    public long PaymentTypeID { get; set; }
    public long AccountCardID { get; set; }
    public long LocationID { get; set; }
    /// <summary>
    /// LocationDesc is a separate field from _LocationDescription further down, and nothing here
    /// keeps the two in step.
    /// </summary>
    public string LocationDesc { get; set; } = "";
    public long DepotID { get; set; }
    public long DriverID { get; set; }
    public long FleetID { get; set; }
    /// <summary>
    /// Defaults to e_ManifestJobType.Costing, the same default that cls_TMS_Incidental uses.
    /// </summary>
    public e_ManifestJobType ManifestJobType { get; set; } = e_ManifestJobType.Costing;
    public long ManifestID { get; set; }
    public int IndicatedOdomKms { get; set; }
    public int ActualOdomKms { get; set; }
    public int DistanceTravelled { get; set; }
    public long FuelTypeID { get; set; }
    public double Litres { get; set; }
    public double Price { get; set; }
    public double Discount { get; set; }
    public double Rebate { get; set; }
    public double TransFee { get; set; }
    public double TotalPrice { get; set; }
    public string RefNumber { get; set; } = "";
    public int Validated { get; set; }
    public DateTime LastUpdated { get; set; }
    public long StatusID { get; set; }
    public string Comment { get; set; } = "";

    public double _TypeNumericValue { get; set; }
    public double _StatusNumeric { get; set; }
    public long _OdoReadingTypeID { get; set; }
    /// <summary>
    /// _OdoReadingTypeID and _CancelledStatusID are extra IDs carried alongside the record; nothing
    /// in this class sets them.
    /// </summary>
    public long _CancelledStatusID { get; set; }

    public string _TypeCode { get; set; } = "";
    public string _TypeDescription { get; set; } = "";
    public string _PaymentTypeCode { get; set; } = "";
    public string _PaymentTypeDescription { get; set; } = "";
    public string _LocationCode { get; set; } = "";
    public string _LocationDescription { get; set; } = "";
    public string _DepotCode { get; set; } = "";
    public string _DepotDescription { get; set; } = "";
    public string _DriverCode { get; set; } = "";
    public string _DriverDescription { get; set; } = "";
    public string _FleetCode { get; set; } = "";
    public string _FleetDescription { get; set; } = "";
    public string _FuelTypeCode { get; set; } = "";
    public string _FuelTypeDescription { get; set; } = "";
    public string _StatusCode { get; set; } = "";
    public string _StatusDescription { get; set; } = "";
}
