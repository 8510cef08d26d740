using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Outcome of a trolley swap check: whether it succeeded and which sales order and return consignment it created.
    /// </summary>
    public class cls_TrolleySwapCheckResult
    {
        public bool Success { get; set; }
        public string Message { get; set; } = "";
        public bool CreatedSalesOrder { get; set; }
        public long SalesOrderID { get; set; }
        public bool CreatedReturnConsignment { get; set; }
        public long ReturnConsignmentID { get; set; }
    }
}
