/*
 * One till transaction mapped to the TillTransaction table for sync: till and register, a
 * transaction type, type ID and tender type stored as plain numbers, an amount and time, and links
 * to a user, an employee and a sales order.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    [cls_Sync.Table("TillTransaction", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_TillTransaction : LANTAVIA.Entities.cls_Sync
    {
        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }
        /// <summary>
        /// Till, register, user, employee and sales order IDs are synced through GUID lookups on
        /// their own tables, with each entity class named as the dependant.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Till", GUIDLookupTable = "Till", GUIDLookup = true)]
        public long TillID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_TillRegister", GUIDLookupTable = "TillRegister", GUIDLookup = true)]
        public long TillRegisterID { get; set; }
        /// <summary>
        /// TransactionType and TenderType are plain ints rather than enums, so nothing here limits
        /// their range.
        /// </summary>
        [cls_Sync.Field(Sync = true)]
        public int TransactionType { get; set; }
        [cls_Sync.Field(Sync = true)]
        public long TypeID { get; set; }
        [cls_Sync.Field(Sync = true)]
        public int TenderType { get; set; }
        [cls_Sync.Field(Sync = true)]
        public double Amount { get; set; }
        [cls_Sync.Field(Sync = true)]
        public DateTime TxnDateTime { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookupTable = "User", GUIDLookup = true)]
        public long UserID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Employee", GUIDLookupTable = "Employee", GUIDLookup = true)]
        public long EmployeeID { get; set; }
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_SalesOrder", GUIDLookupTable = "SalesOrder", GUIDLookup = true)]
        public long SalesOrderID { get; set; }
        /// <summary>
        /// DepositID is not synced, and ID is the only other member left out.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public long DepositID { get; set; }

    }


}
