/*
 * Holds one batch card as a mutable record: a block of stored columns, the child collections that
 * belong to the card, three related objects, and a set of underscore-prefixed working values
 * outside the stored region. Callers fill and read the properties directly, and nothing here
 * validates, loads or saves. Strings, lists, the dictionary and the related objects start
 * non-null. The four child arrays and the DataView start null until assigned, so code reading
 * BatchLines, BatchProcLines, BatchCardMaterials or CompletionLines has to allow for null.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCard
    {
        #region DAO data

        public long ID { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null, like the other string columns here, so a new
        /// object can be concatenated or compared at once.
        /// </summary>
        public string BatchNumber { get; set; } = "";
        public long FormulaID { get; set; }
        public long ProcedureID { get; set; }
        public long FMWorkCentreID { get; set; }
        /// <summary>
        /// Date columns left unset hold DateTime.MinValue rather than null, so an empty date has to
        /// be recognised by that value.
        /// </summary>
        public DateTime EnteredDate { get; set; }
        public long EnteredByID { get; set; }
        public DateTime ScheduledDate { get; set; }
        public DateTime ScheduledEndDate { get; set; }
        /// <summary>
        /// Quantity is double while QtyCompleted, FormulaQty and the cost totals are decimal, so
        /// arithmetic across them needs an explicit conversion.
        /// </summary>
        public double Quantity { get; set; }
        public long UOMID { get; set; }
        public string Labelling { get; set; } = "";
        public string Packaging { get; set; } = "";
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        /// <summary>
        /// A new card is active by default; the other YesNoType columns take the enum's default
        /// value.
        /// </summary>
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime StartBatchTime { get; set; }
        public DateTime FinishBatchTime { get; set; }
        public double Hours { get; set; }
        public double OverheadHours { get; set; }
        public double PercYield { get; set; }
        public YesNoType ConformFlag { get; set; }
        public double QCSpecGravity { get; set; }
        public DateTime QCDateTested { get; set; }
        public long StatusID { get; set; }
        public int PrintVersion { get; set; }
        public int CompletedPrintFlag { get; set; }
        public DateTime CompletionDate { get; set; }
        public long TestedByID { get; set; }
        public long ReviewedByID { get; set; }
        public DateTime IssuedDate { get; set; }
        public long WarehouseID { get; set; }
        public long MasterBatchID { get; set; }
        public decimal QtyCompleted { get; set; }
        public long ProductID { get; set; }
        public decimal TotalLabourCost { get; set; }
        public decimal TotalMaterialCost { get; set; }
        public decimal TotalOverheadCost { get; set; }
        public decimal TotalPackagingCost { get; set; }
        public decimal FormulaQty { get; set; }
        public long ParentBatchCardID { get; set; }
        public long TopMostBatchCardID { get; set; }
        public long ActivePickJobID { get; set; }
        /// <summary>
        /// PickedQty here is double; the parts-used record carries its own PickedQty as decimal,
        /// and the finished-product record carries its own as double.
        /// </summary>
        public double PickedQty { get; set; }
        public decimal TargetAmount { get; set; }
        public long TargetUOMID { get; set; }
        public YesNoType MultipleProdFlag { get; set; }
        public DateTime EstDueDate { get; set; }

        /// <summary>
        /// Batch card ingredient lines
        /// </summary>
        public cls_VALLATRO_BatchCardLine[] BatchLines { get; set; }

        /// <summary>
        /// Procedure lines
        /// </summary>
        public cls_VALLATRO_BatchCardProcLine[] BatchProcLines { get; set; }

        /// <summary>
        /// Materials Used for Batch (ie. component products & FW partial units)
        /// </summary>
        public cls_VALLATRO_BatchCardMaterial[] BatchCardMaterials { get; set; }

        /// <summary>
        /// Batch completions
        /// </summary>
        public cls_VALLATRO_BatchCardCompletion[] CompletionLines { get; set; }

        /// <summary>
        /// Batch Card Completion parts used over all completions
        /// </summary>
        public List<cls_VALLATRO_BatchCardPartsUsed> CompletionPartsUsed { get; set; } = [];

        /// <summary>
        /// Batch Card FinishedProducts
        /// </summary>
        public List<cls_VALLATRO_BatchCardProduct> FinishedProducts { get; set; } = [];

        /// <summary>
        /// To contain the Over completion entries from multiple partially completion runs
        /// </summary>
        public List<cls_VALLATRO_BatchCardOverCompLog> OverCompLogEntries { get; set; } = [];
        #endregion DAO data

        /// <summary>
        /// Relates to the FK_Form_FormulaID relatonship
        /// </summary>
        public cls_VALLATRO_Formula Formula { get; set; } = new cls_VALLATRO_Formula();

        /// <summary>
        /// Relates to the FK_FM_Procedures_FormulaID relatonship
        /// </summary>
        public cls_VALLATRO_Procedure Procedure { get; set; } = new cls_VALLATRO_Procedure();

        /// <summary>
        /// Relates to the FK_Form_WorkCentreID relatonship
        /// </summary>
        public cls_VALLATRO_FMWorkCentre FMWorkCentre { get; set; } = new cls_VALLATRO_FMWorkCentre();

        /// <summary>
        /// Null until a DataView is assigned, because unlike most working values here it has no
        /// initializer.
        /// </summary>
        public System.Data.DataView _CurrentPartsUsed { get; set; }
        /// <summary>
        /// Kept apart from ScheduledDate, so changing the scheduled date leaves this value as it
        /// was until code sets it.
        /// </summary>
        public System.DateTime _OldScheduledDate { get; set; }
        public bool _HasAcceptedChange { get; set; }
        public bool _IsCompletion { get; set; }
        public bool _IsPartialCompletion { get; set; }
        public bool _UpdateCosts { get; set; }
        public decimal _CompletionRatio { get; set; }
        public decimal _OldQtyCompleted { get; set; }
        /// <summary>
        /// _OldQuantity is decimal though Quantity is double, so copying Quantity into it or
        /// comparing the two needs a conversion.
        /// </summary>
        public decimal _OldQuantity { get; set; }
        public long _ProductGroupID { get; set; }
        public long _LastUOMID { get; set; }
        public long _ProdAltUOMID { get; set; }
        public bool _CreateSubBatches { get; set; }
        public bool _CreateAllLevels { get; set; }
        public bool _UseExistingStock { get; set; }
        public bool _HasChildren { get; set; }
        public bool _UpdateAllChildren { get; set; }
        public int _ChildLevel { get; set; }
        /// <summary>
        /// A separate field from StatusID, so StatusID can change without altering this value.
        /// </summary>
        public long _OrigStatusID { get; set; }
        public bool _IsReversal { get; set; }
        public long _TopMostMasterBatchID { get; set; }
        public string _TopMostMasterBatchNotes { get; set; }
        public string _TopMostMasterBatchNumber { get; set; }

        /// <summary>
        /// For saving the original location on upon batch issue
        /// </summary>
        public long _OrigWarehouseID { get; set; }

        /// <summary>
        /// For keeping an original copy of process lines
        /// </summary>
        public cls_VALLATRO_BatchCardProcLine[] Orig_BatchProcLines { get; set; }
        /// <summary>
        /// These working text values start as empty strings, not null.
        /// </summary>
        public string _ProductCode { get; set; } = "";
        public string _ProductDesc { get; set; } = "";
        public string _ProductShortDesc { get; set; } = "";
        public string _HazchemClass { get; set; } = "";
        public string _UOMCode { get; set; } = "";
        /// <summary>
        /// Starts as an empty dictionary keyed by long; Add with a key already present throws,
        /// while the indexer replaces the entry.
        /// </summary>
        public Dictionary<long, cls_WMS_ProdWH> _dicProdWH { get; set; } = [];
        /// <summary>
        /// Starts empty rather than null, like BatchNumber.
        /// </summary>
        public string _OrigBatchNumber { get; set; } = "";
    }
}
