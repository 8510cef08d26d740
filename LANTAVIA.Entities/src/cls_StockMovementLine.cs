using LANTAVIA.Enums;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// A movement line; BatchDetailLines starts as an empty list.
    /// </summary>
    public class cls_StockMovementLine
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long UOMID { get; set; }
        public double TransferQty { get; set; }
        public double SOHQuantity { get; set; }
        public long StockMovementID { get; set; }
        public List<cls_StockMovementBatchDetail> BatchDetailLines { get; set; } = new List<cls_StockMovementBatchDetail>() { };
        public long ToProductID { get; set; }
        public string _ProductCode { get; set; } = "";
        public double ProductCost { get; set; }
        /// <summary>
        /// Typed as double even though it holds an ID.
        /// </summary>
        public double _TraceabilityID { get; set; } // holds a single traceability ID -- only uses if load is the current load running with the WPF
    }
}
