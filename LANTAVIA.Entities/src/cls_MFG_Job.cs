/*
 * Represents a manufacturing job with its table fields and its child data. The children are the
 * BOM, routing, process, operation, completion, parts-used, scrap, variance and external-movement
 * lines. Underscore-prefixed working values follow them. The _Previous values sit beside the live
 * fields they share names with, such as _PreviousStatusID beside StatusID. _SubJobs holds child
 * jobs as full cls_MFG_Job objects.
 */
using System;
using System.Data;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_Job
    {

        #region Table fields

        public long ID { get; set; }
        public string JobNumber { get; set; } = "";
        public long ProductID { get; set; }
        public long BOMID { get; set; }
        public long RoutingID { get; set; }
        public int SpecialJobFlag { get; set; }
        public double Quantity { get; set; }
        public double OriginalQuantity { get; set; }
        public DateTime DateEntered { get; set; }
        public DateTime JobDate { get; set; }
        public DateTime DateRequired { get; set; }
        public DateTime ScheduledStartDate { get; set; }
        public DateTime ScheduledFinishDate { get; set; }
        public DateTime DateCompleted { get; set; }
        public long WarehouseID { get; set; }
        public long FGWarehouseID { get; set; }
        public double BudgetHours { get; set; }
        public double BudgetAmount { get; set; }
        public double ActualHours { get; set; }
        public double ActualHoursEntered { get; set; }
        public double LabourRate { get; set; }
        public double ActualAmount { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// DebitMaterial and CreditFinishedGoods start as Yes on a new instance unless a caller
        /// sets them otherwise.
        /// </summary>
        public YesNoType DebitMaterial { get; set; } = YesNoType.Yes;
        public YesNoType CreditFinishedGoods { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public long EnteredByID { get; set; }
        public double OutstandingQuantity { get; set; }
        public double CompletedQuantity { get; set; }
        public int RunNumber { get; set; }
        public string RunReference { get; set; }
        public string Drawing { get; set; } = "";
        public string Notes { get; set; } = "";
        public int PrintVersion { get; set; }
        public long SalesOrderLineID { get; set; }
        public double TotalLabourCost { get; set; }
        public double TotalOverheadCost { get; set; }
        public double TotalMaterialCost { get; set; }
        public double TotalExternalProcCost { get; set; }
        public DateTime LastCompletionDate { get; set; }

        public long ActivePickJobID { get; set; }

        public double PickedQty { get; set; }

        public long WorkCentreID { get; set; }

        /// <summary>
        /// ParentJobID and TopMostJobID hold job IDs, while _SubJobs holds child job objects.
        /// Nothing in this class keeps the IDs and the list in step.
        /// </summary>
        public long ParentJobID { get; set; }

        public long TopMostJobID { get; set; }

        public long ChassisID { get; set; }

        public long ExternalJobID { get; set; }

        public int RequestCompletion { get; set; }

        public DateTime RequestCompletionDate { get; set; }

        public long RequestCompletionUserID { get; set; }

        public YesNoType UseParentWorkCentre { get; set; }

        #region Scheduling fields

        public YesNoType RequireDateRecalc { get; set; }

        public YesNoType IsRunReleased { get; set; }

        #endregion
        public long ProductionSequence { get; set; }

        public long RunJobSequence { get; set; }
        #endregion

        #region Child objects
        /// <summary>
        /// BOMDetails and RoutingDetails start as empty objects rather than null. The line arrays
        /// below start as null, and CompletionPartsUsed and _SubJobs start as empty lists.
        /// </summary>
        public cls_MFG_BOM BOMDetails { get; set; } = new cls_MFG_BOM();

        public cls_MFG_RoutingDetail RoutingDetails { get; set; } = new cls_MFG_RoutingDetail();

        /// <summary>
        /// These arrays have a fixed size, so adding a line means assigning a new array. Code that
        /// loops over them has to handle null.
        /// </summary>
        public cls_MFG_BOMProcess[] Processes { get; set; }

        public cls_MFG_JobOperation[] OperationLines { get; set; }

        public cls_MFG_JobCompleteLine[] CompletionLines { get; set; }

        public List<cls_MFG_JobPartsUsed> CompletionPartsUsed { get; set; } = new List<cls_MFG_JobPartsUsed>();
        public cls_MFG_JobScrap[] ScrapLines { get; set; }

        public cls_MFG_JobVariance[] VarianceLines { get; set; }

        public cls_MFG_JobExtMovement[] ExternalMovementLines { get; set; }
        #endregion

        #region Hidden fields
        //hidden fields and temporary variables used for internal calculations (not saved to any table)
        public DataView _OutstandingPartsView { get; set; }

        public long _PreviousStatusID { get; set; }
        public long _PreviousFGWarehouseID { get; set; }
        public long _PreviousWarehouseID { get; set; }
        public double _PreviousQuantity { get; set; }
        public double _PreviousOutstanding { get; set; }
        public long _PreviousChassisID { get; set; }

        public string _NewChassisNo { get; set; }

        public bool _CreateSubJob { get; set; }

        public bool _CreateAllLevels { get; set; }

        public bool _UseExistingStock { get; set; }

        public bool _bSkipWIPBin { get; set; }

        public int _iLevel { get; set; }

        /// <summary>
        /// Each nested job has its own _SubJobs list, so a tree of any depth can be held. Code that
        /// walks it follows these lists down each level.
        /// </summary>
        public List<cls_MFG_Job> _SubJobs { get; set; } = new List<cls_MFG_Job>();

        #endregion
    }
}
