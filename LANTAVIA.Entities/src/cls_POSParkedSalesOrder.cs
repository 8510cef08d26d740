/*
 * Records a sales order parked on a POS machine, mapped to the POSParkedSalesOrder table for sync,
 * with the time it was parked and the machine name.
 */
using System;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("POSParkedSalesOrder", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_POSParkedSalesOrder : cls_Sync
    {
        /// <summary>
        /// The local row ID is not synced, and neither are the employee name and order number shown
        /// below; the employee and sales order links are resolved by GUID lookup on their own
        /// tables instead.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public int ID = 0;
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Employee", GUIDLookup = true, GUIDLookupTable = "Employee")]
        public int EmployeeID = 0;
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SalesOrder", GUIDLookup = true, GUIDLookupTable = "SalesOrder")]
        public int SalesOrderID = 0;
        [cls_Sync.Field(Sync = true)]
        public DateTime ParkedDateTime = DateTime.MinValue;
        [cls_Sync.Field(Sync = true)]
        public string MachineName = "";
        [cls_Sync.Field(Sync = false)]
        public string EmployeeName = "";
        [cls_Sync.Field(Sync = false)]
        public string SalesOrderNo = "";

    }
}
