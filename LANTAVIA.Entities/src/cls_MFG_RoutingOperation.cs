/*
 * One operation of a routing, linked by RoutingDetailID, with the product, work centre and BOM
 * node it uses, its hours, dimensions and costs, and underscore fields that hold codes and rates
 * beside the IDs.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Operation of a routing (MFG_RoutingOperation table).
    /// </summary>
    public class cls_MFG_RoutingOperation
    {
        public long ID { get; set; }
        public string BlockText { get; set; } = "";
        public long BOMNodeID { get; set; }
        public long CommentID { get; set; }
        public string DrawingReference { get; set; } = "";
        /// <summary>
        /// Hours, dimensions and unit count are decimal while Quantity and both process costs are
        /// double, so any cost computed from hours and quantity needs explicit casts.
        /// </summary>
        public decimal FabricationHours { get; set; }
        public string MoveTo { get; set; } = "";
        public string OperationDesc { get; set; } = "";
        public int OperationNo { get; set; }
        public long OperationTypeID { get; set; }
        public double ProcessTotalCost { get; set; }
        public double ProcessUnitCost { get; set; }
        public string ProductDesc { get; set; } = "";
        public long ProductID { get; set; }
        public double Quantity { get; set; }
        public long RoutingDetailID { get; set; }
        public decimal SetupHours { get; set; }
        public decimal UnitCount { get; set; }
        public decimal UnitLength { get; set; }
        public decimal UnitWidth { get; set; }
        public long WorkCentreID { get; set; }
        /// <summary>
        /// These underscore values start as "" or 0 and are not derived from the IDs by this class.
        /// </summary>
        public string _OperationType { get; set; } = "";
        public string _ProductCode { get; set; } = "";
        public decimal _ProductWastagePercent { get; set; }
        public string _ReferenceCode { get; set; } = "";
        public string _WorkCentreCode { get; set; } = "";
        public decimal _WorkCentreDirectHour { get; set; }
        public decimal _WorkCentreOverHead { get; set; }
    }
}
