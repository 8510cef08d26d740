using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Employee is synced with the sync type given by its namespace name, which differs from the
    /// form used in cls_ComPortCommands.
    /// </summary>
    [cls_Sync.Table("Employee", IsSync = true, SyncType = "lantaviaSync.cls_Sync")]
    public class cls_Employee : cls_Sync
    {
        // Added attributes to implement sync in Entities project
        #region DB Fields

        [cls_Sync.Field(Sync = false)]     // ID                      
        public Int64 ID { get; set; } = 0; // Int64 ID
        [cls_Sync.Field(Sync = true)]     // EmployeeNo                        
        public string EmployeeNo { get; set; } = "";        
        [cls_Sync.Field(Sync = true)]     // Name   
        public String Name { get; set; } = "";
        [cls_Sync.Field(Sync = true)]     // LastUpdated                      
        public DateTime LastUpdated { get; set; } = DateTime.MinValue; // 10AUG2009
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]     // LastUserID  
        public Int64 LastUserID { get; set; } = 0;
        [cls_Sync.Field(Sync = true)]     // Active  
        public YesNoType Active { get; set; } = YesNoType.Yes;
        [cls_Sync.Field(Sync = true)]     // IsCounterStaff                     
        public YesNoType IsCounterStaff { get; set; } = YesNoType.No;
        [cls_Sync.Field(Sync = true)]     // CardNumber                        
        public String CardNumber { get; set; } = "";

        /// <summary>
        /// The salesman is resolved through the PARAM table, using the SALESMAN parameter as the
        /// dependant class.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.SALESMAN")]     // SalesmanID  
        public Int64 SalesmanID { get; set; } = 0; //250313 LongSalesmanID        
        /// <summary>
        /// The address object, phone numbers, e-mails and POS groups are not synced here. The
        /// address is linked only through AddressID.
        /// </summary>
        [cls_Sync.Field(Sync = false)]     // EmployeeAddress  
        public cls_Address EmployeeAddress { get; set; } = new cls_Address();

        // 15MAR2011: employee type
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.EMPLOYEE_TYPE")]     // EmployeeTypeID  
        public Int64 EmployeeTypeID { get; set; } = 0; //Int64 EmployeeTypeID
        /// <summary>
        /// Phone numbers and e-mail addresses have no initialiser and may be null, so check them
        /// before looping over them.
        /// </summary>
        [cls_Sync.Field(Sync = false)]     // TelephoneNumbers   
        public cls_Telephone[] TelephoneNumbers { get; set; }
        [cls_Sync.Field(Sync = false)]     // EmailAddresses        
        public cls_Email[] EmailAddresses { get; set; }


        // 2020507 160020: Added POS fields - cls_Employee.cs and cls_Tables.cs.  It was for POS project to connect to LANTAVIA ERP but We have decided that it will have a separate database.
        [cls_Sync.Field(Sync = false)]     // POSEmployeeGroupEmployee  
        public List<cls_POSEmployeeGroupEmployee> POSEmployeeGroupEmployee { get; set; } = new List<cls_POSEmployeeGroupEmployee>();
        /// <summary>
        /// AddressID, PricingDebtorID and DefaultWarehouseID are each mapped by GUID to their own
        /// table during sync.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "cls_Address", GUIDLookup = true, GUIDLookupTable = "Address")]     // AddressID  
        public Int64 AddressID { get; set; } = 0; //250313 Int AddressID
        [cls_Sync.Field(Sync = true, DependantClass = "cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]     // PricingDebtorID  
        public Int64 PricingDebtorID { get; set; } = 0; //250313 Int PricingDebtorID
        [cls_Sync.Field(Sync = true)]     // MaxDiscount  
        public Double MaxDiscount { get; set; } = 0;
        [cls_Sync.Field(Sync = true, DependantClass = "cls_WMS_Warehouse", GUIDLookup = true, GUIDLookupTable = "WMS_Warehouse")]     // DefaultWarehouseID  
        public Int64 DefaultWarehouseID { get; set; } = 0; //250313 Int DefaultWarehouseID
        /// <summary>
        /// This depot ID is synced as a raw number, with no GUID lookup, so the value must match in
        /// every database.
        /// </summary>
        [cls_Sync.Field(Sync = true)]     // DefaultDepotID  
        public Int64 DefaultDepotID { get; set; } = 0; //Int64 DefaultDepotID
        #endregion
    }
}
