/*
 * Holds one stock snapshot for a principal and warehouse at an effective date. It records
 * calculated and actual pallet totals for DG and non-DG stock, and keeps a list of manual charge
 * lines.
 */
using LANTAVIA.Enums;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	public class cls_WMS_StockSnapshot
	{
		public Int64 ID { get; set; }
		public DateTime EffectiveDate { get; set; }
		public DateTime DateGenerated { get; set; }
		public Int64 UserID { get; set; }
		public Int64 PrincipalID { get; set; }
		public Int64 WarehouseID { get; set; }
		/// <summary>
		/// Calculated pallet totals are whole numbers, while actual totals are doubles and may hold
		/// fractions.
		/// </summary>
		public Int32 TotalDGPalletsCalc { get; set; }
		public Double TotalDGPalletsActual { get; set; }
		public Int32 TotalNonDGPalletsCalc { get; set; }
		public Double TotalNonDGPalletsActual { get; set; }
		public Int64 ServiceChargeID { get; set; }

		/// <summary>
		/// The _ original identifier
		/// </summary>
		public Int64 _OrigID { get; set; }

		/// <summary>
		/// The manual charge lines
		/// </summary>
		public List<cls_WMS_StockSnapshotManualCharge> ManualChargeLines { get; set; } = new List<cls_WMS_StockSnapshotManualCharge>();
	}

}
