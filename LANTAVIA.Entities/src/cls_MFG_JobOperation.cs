/*
 * Represents one operation line on a job. It is tied to the job, a work centre, a BOM node, a
 * product and a routing operation. It carries planned and actual setup and fabrication hours,
 * costs, dates and display text. The underscore members hold looked-up status and work-centre
 * codes and an offsite flag.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_JobOperation
    {
        #region Table fields
        public long ID { get; set; }
        public int OperationNo { get; set; }
        public long WorkCentreID { get; set; }
        public double SetupHours { get; set; }
        public double FabricationHours { get; set; }
        public double ActualSetupHours { get; set; }
        public double ActualFabHours { get; set; }
        public long JobID { get; set; }
        public long BOMNodeID { get; set; }
        public long ProductID { get; set; }
        public double Quantity { get; set; }
        public long RoutingOpID { get; set; }
        /// <summary>
        /// Unit cost and total cost are stored separately; neither is computed from the other here.
        /// </summary>
        public double ProcessUnitCost { get; set; }
        public double ProcessTotalCost { get; set; }
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        /// <summary>
        /// ActualHours is decimal while the other hour fields are double, so combining them needs
        /// an explicit conversion.
        /// </summary>
        public decimal ActualHours { get; set; }
        public long OperationStatusID { get; set; }
        public string ProductDesc { get; set; } = "";
        public string BlockText { get; set; } = "";
        public string MoveTo { get; set; } = "";
        public string DrawingReference { get; set; } = "";
        public string OperationDesc { get; set; } = "";
        public long OriginalProductID { get; set; }
        public decimal WastagePercentApplied { get; set; }
        #endregion

        #region Calculated fields
        public string _OperationStatusCode { get; set; } = "";
        public string _WorkCentreCode { get; set; } = "";
        public YesNoType _Offsite { get; set; }
        #endregion
    }
}
