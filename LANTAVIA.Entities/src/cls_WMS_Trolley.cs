/*
 * Holds one trolley, with its serial number, warehouse, debtor, receiver and address, capacity and
 * current level, and links to a sales order and a return consignment.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for trolley.
    /// </summary>
    public class cls_WMS_Trolley
    {
        public long ID { get; set; }
        public long AddressID { get; set; }
        /// <summary>
        /// RequiresCreditNote and RequiresLastRead are ints rather than YesNoType like Active, so
        /// callers compare them as numbers.
        /// </summary>
        public int RequiresCreditNote { get; set; }
        public string SerialNo { get; set; } = "";
        public long WarehouseID { get; set; }
        public long DebtorID { get; set; }
        public long ReceiverID { get; set; }
        public long ProductID { get; set; }
        public double Capacity { get; set; }
        /// <summary>
        /// Capacity is double but CurrentLevel is decimal, so a fill ratio needs a cast, for
        /// example (double)CurrentLevel / Capacity.
        /// </summary>
        public decimal CurrentLevel { get; set; }
        public YesNoType Active { get; set; }
        public long SalesOrderID { get; set; }
        public DateTime LastChecked { get; set; }
        public int RequiresLastRead { get; set; }
        public long ReturnConsignmentID { get; set; }
        public long TrolleyProductID { get; set; }
    }
}
