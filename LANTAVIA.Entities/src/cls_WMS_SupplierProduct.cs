/*
 * Holds one supplier's terms for a product: the supplier's code, description and barcode, current
 * and previous price with currency, ranking, order limits, lead time, approval state, delivery
 * days and import costs. Underscore-prefixed properties sit beside the stored ones, such as
 * _OrigCurrentPrice next to CurrentPrice.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [WMS_SupplierProduct] table.
    /// </summary>
    public class cls_WMS_SupplierProduct
    {
        public long ID { get; set; }
        public long ProductID { get; set; }
        public long SupplierID { get; set; }
        public string ProductCode { get; set; } = "";
        public string ProductDescription { get; set; } = "";
        /// <summary>
        /// CurrentPrice is double but PreviousPrice is decimal, so moving the current price into
        /// the previous one needs an explicit cast.
        /// </summary>
        public double CurrentPrice { get; set; }
        public DateTime CurrentDate { get; set; }
        public long CurCurrencyID { get; set; }
        public decimal PreviousPrice { get; set; }
        public DateTime PreviousDate { get; set; }
        public long PrevCurrencyID { get; set; }
        public int Ranking { get; set; }
        public double MinOrderQty { get; set; }
        public double OrderMultiple { get; set; }
        public string FreightDetails { get; set; } = "";
        public string Comments { get; set; } = "";
        public YesNoType Active { get; set; }
        public DateTime LastUpdated { get; set; }
        public long UOMID { get; set; }
        public long LeadTime { get; set; }
        public long ApprovalStatusID { get; set; }
        public DateTime ApprovedDate { get; set; }
        public DateTime ReviewDate { get; set; }
        public string ApprovalNotes { get; set; } = "";
        /// <summary>
        /// One int for each weekday from Monday to Sunday, unlike the YesNoType day flags of
        /// cls_WMS_CycleCountDays.
        /// </summary>
        public int DelivMo { get; set; }
        public int DelivTu { get; set; }
        public int DelivWe { get; set; }
        public int DelivTh { get; set; }
        public int DelivFr { get; set; }
        public int DelivSa { get; set; }
        public int DelivSu { get; set; }
        public YesNoType DirectDelivery { get; set; }
        public string TariffCode { get; set; } = "";
        public double ImportDutyPct { get; set; }
        public double PurchaseFreightPct { get; set; }
        public string Barcode { get; set; } = "";
        /// <summary>
        /// These three mirror CurrentPrice, CurrentDate and CurCurrencyID one for one.
        /// </summary>
        public double _OrigCurrentPrice { get; set; }
        public DateTime _OrigCurrentDate { get; set; }
        public long _OrigCurCurrencyID { get; set; }
        public bool _UpdateOtherRankings { get; set; }
        public string _CurrencyCode { get; set; } = "";
    }
}
