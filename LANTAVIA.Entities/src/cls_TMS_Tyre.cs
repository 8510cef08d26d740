/*
 * Records one tyre: its type, case and retread kilometre figures, tread depth, purchase and total
 * cost, current and previous fleet and position, inspection and retire details, identifiers and
 * notes. Underscore-prefixed strings carry codes and descriptions for the type, manufacturer,
 * fleet, location, retire reason and notes, and StockTransaction can attach a stock transaction.
 */
using System;
using System.ComponentModel.DataAnnotations;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_TMS_Tyre
    {
        #region property declarations

        public long ID { get; set; }
        public long TypeID { get; set; }
        /// <summary>
        /// Expected and actual retread counts are separate ints; nothing here compares them or
        /// derives a remaining count.
        /// </summary>
        public int CaseExpectedRetreads { get; set; }
        public int CaseActualRetreads { get; set; }
        public int CaseProposedKms { get; set; }
        public int CaseAccumulatedKms { get; set; }

        public int RetreadProposedKms { get; set; }
        public int RetreadActualKms { get; set; }

        public int CurrentTreadDepth { get; set; }
        
        /// <summary>
        /// Unset DateTime fields such as RetireDate hold DateTime.MinValue, not null.
        /// </summary>
        public DateTime PurchaseDate { get; set; }
        /// <summary>
        /// PurchaseCost and TotalCost are separate doubles; nothing here keeps TotalCost at least
        /// PurchaseCost.
        /// </summary>
        public double PurchaseCost { get; set; }
        public double TotalCost { get; set; }
        public long CurrentFleetID { get; set; }
        public long CurrentLocationID { get; set; }
        public int CurrentPosition { get; set; }
        public DateTime LastInspectionDate { get; set; }
        public int InspectionFreqDays { get; set; }
        public DateTime RetireDate { get; set; }
        public long RetireReasonID { get; set; }
        public int Branded { get; set; }
        public DateTime LastUpdated { get; set; }
        public DateTime EnteredDate { get; set; }
        public int CurrentMovement { get; set; }
        public long PreviousFleetID { get; set; }
        public int PreviousPosition { get; set; }
        public long MiscNotesID { get; set; }

        public string TyreNumber { get; set; } = "";
        public string SerialNumber { get; set; } = "";
        public string BatchNumber { get; set; } = "";
        public string BarCode { get; set; } = "";
        public string Notes { get; set; } = "";

        public string _TypeCode { get; set; } = "";
        public string _TypeDescription { get; set; } = "";
        public string _TyreManufacturer { get; set; } = "";
        public string _CurrentFleetCode { get; set; } = "";
        public string _CurrentFleetDescription { get; set; } = "";
        public string _CurrentLocationCode { get; set; } = "";
        public string _CurrentLocationDescription { get; set; } = "";
        public string _RetireReasonCode { get; set; } = "";
        public string _RetireReasonDescription { get; set; } = "";
        public string _MiscNotesCode { get; set; } = "";
        public string _MiscNotesDescription { get; set; } = "";

        /// <summary>
        /// The only nullable member; it stays null unless a transaction is assigned.
        /// </summary>
        public cls_WMS_StockTransaction? StockTransaction { get; set; }

        #endregion
    }
}
