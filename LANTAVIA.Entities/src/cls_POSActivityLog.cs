/*
 * One logged point-of-sale activity: which employee did which EnumPOSActivityLog action at which
 * till and time, with a sales order and a reference.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for posactivity log.
    /// </summary>
    public class cls_POSActivityLog
    {
        public long ID { get; set; }
        public long EmployeeID { get; set; }
        /// <summary>
        /// POSActivityID holds the enum itself, not a row ID.
        /// </summary>
        public EnumPOSActivityLog POSActivityID { get; set; }
        public long TillRegisterID { get; set; }
        public DateTime ActivityTime { get; set; }
        public long SalesOrderID { get; set; }
        public long ReferenceTypeID { get; set; }
        public long ReferenceID { get; set; }
        public string Notes { get; set; } = "";
    }
}
