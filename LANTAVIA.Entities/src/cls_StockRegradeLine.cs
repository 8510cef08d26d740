using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
	/// <summary>
	/// One line of a stock regrade, moving a quantity of batch stock from the old grade to the new
	/// grade in one bin.
	/// </summary>
	public class cls_StockRegradeLine
	{
		public Int64 ID { get; set; }
		public Int64 RegradeID { get; set; }
		public Int32 LineNumber { get; set; }
		public Int64 PrincipalID { get; set; }
		public Int64 ProductID { get; set; }
		public DateTime MfgDate { get; set; }
		public DateTime UseByDate { get; set; }
		public string Serial_Batch { get; set; } = "";
		public Int64 OldGradeID { get; set; }
		/// <summary>
		/// SOH quantity is a double here, while the working copy below is a decimal.
		/// </summary>
		public Double SOHQty { get; set; }
		public Int64 NewGradeID { get; set; }
		public Double SOHRegradeQty { get; set; }
		public Int64 BinLocationID { get; set; }
		public Int64 PackageID { get; set; }
		public string Notes { get; set; } = "";
		public Int64 StockNotesID { get; set; }


		/// <summary>
		/// Extra fields held during the process
		/// </summary>
		public Int64 _WMS_WBatchBinID { get; set; }
		/// <summary>
		/// Decimal working copy of the SOH quantity; conversions between it and the double field
		/// may round.
		/// </summary>
		public decimal _WMS_SOHQty { get; set; }
		/// <summary>
		/// Flag the line to be saved during a save event
		/// </summary>
		public bool _SaveLine { get; set; }
	}
}
