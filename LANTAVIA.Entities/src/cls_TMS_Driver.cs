/*
 * Holds driver master data and a small day-off record. cls_TMS_WorkSchedule ties a DayOffDate to a
 * driver through DriverID. cls_TMS_Driver carries the driver's contact, licence, medical,
 * accreditation, pay and GPS details. Its lists and the nested Address start as empty objects
 * rather than null, and its strings start as empty strings, so a new driver can be filled in
 * without null checks.
 */
namespace LANTAVIA.Entities;
    
public class cls_TMS_WorkSchedule
{
    public long ID { get; set; }
        
    public long DriverID { get; set; }

    public DateTime DayOffDate { get; set; }
}

public class cls_TMS_Driver
{
    /// <summary>
    /// Starts at -1 instead of the default 0, so a newly built driver has a negative ID until a
    /// value is assigned.
    /// </summary>
    public long ID { get; set; } = -1;

    public string EmployeeNo { get; set; } = "";
        
    public string Name { get; set; } = "";
        
    public LANTAVIA.Enums.YesNoType Active { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        
    public LANTAVIA.Enums.YesNoType _Available { get; set; } = LANTAVIA.Enums.YesNoType.Yes;
        
    public string Position { get; set; } = "";
        
    public long DepotID { get; set; }
        
    public string Comments { get; set; } = "";
        
    public string TelephoneNo { get; set; } = "";
        
    public string AltPhoneNo { get; set; } = "";
        
    public string EmailAddress { get; set; } = "";
        
    public long LicenseTypeID { get; set; }
        
    public long CategoryID { get; set; }
        
    public DateTime LastUpdated { get; set; }
        
    public long EmployeeGroupID { get; set; }
        
    public DateTime StartDate { get; set; }
        
    public DateTime EndDate { get; set; }
        
    public double Salary { get; set; }

    public double Allowance { get; set; }

    public long ContractID { get; set; }
        /// <summary>
        /// Starts as a new cls_Address, so Address is never null on a fresh object. It is separate
        /// from AddressID, and the class does not keep the two in step.
        /// </summary>
        public cls_Address Address { get; set; } = new cls_Address();
    public long AddressID { get; set; }

        
    public long LicenseStateID { get; set; }
        
    public string LicenceNo { get; set; } = "";

    public DateTime LicenseExpiryDate { get; set; }

    public DateTime DOB { get; set; }

        
    public long StatusID { get; set; }
        
    public LANTAVIA.Enums.YesNoType MedicalOKFlag { get; set; }
        
    public DateTime LastMedicalDate { get; set; }
        
    public DateTime NextMedicalDue { get; set; }
        
    public LANTAVIA.Enums.YesNoType IndustryBFMAccr { get; set; }
        
    public DateTime DateIndustryAccred { get; set; }
        
    public LANTAVIA.Enums.YesNoType CompanyBFMAccr { get; set; }
        
    public DateTime DateCompanyAccred { get; set; }
        
    public string AccreditationNo { get; set; } = "";
        
    public long MedCheckIntervalID { get; set; }
        
    public string MedicalNotes { get; set; } = "";
        
    public string EmployeeNotes { get; set; } = "";
        
    public DateTime LicenseCheckDate { get; set; }
        
    public long AccreditationCourseID { get; set; }
        
    public string GPSDriverID { get; set; } = "";
        
    public string GPSPinCode { get; set; } = "";
        
    public DateTime GPSLastUpdated { get; set; }
        
    public long SubcontractorID { get; set; }
        
    public decimal HourlyRate { get; set; }
        
    public long LoginQuSetID { get; set; }
        
    public long LogoffQuSetID { get; set; }
        
    public bool _GPSDetailsChanged { get; set; }

    /// <summary>
    /// This is a public field rather than a property and starts as an empty list. DriverFleetGroups
    /// below is declared the same way.
    /// </summary>
    public List<cls_TMS_DriverDocument> DriverDocuments = new ();

    public string FirstName { get; set; } = "";

    public string Surname { get; set; } = "";

    public List<cls_TMS_GPSDriver> DriverFleetGroups = new();

    /// <summary>
    /// _OrigGPSDriverID and _OrigGPSPinCode sit beside GPSDriverID and GPSPinCode, just as
    /// _OrigName, _OrigSurname and _OrigFirstName sit beside the name fields. The class neither
    /// fills nor compares them.
    /// </summary>
    public string _OrigGPSDriverID { get; set; } = "";

    public string _OrigGPSPinCode { get; set; } = "";
        
    public string _OrigName { get; set; } = "";

    public string _OrigSurname { get; set; } = "";

    public string _OrigFirstName { get; set; } = "";

    public LANTAVIA.Enums.YesNoType _AttractsTax { get; set; }
}
