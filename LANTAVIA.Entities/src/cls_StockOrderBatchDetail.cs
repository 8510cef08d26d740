using LANTAVIA.Enums;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	/// <summary>
	/// Represents a batch detail entry for a stock order.
	/// </summary>
	public class cls_StockOrderBatchDetail : cls_Sync
	{
		/// <summary>
		/// Gets or sets the unique identifier for the stock order batch detail.
		/// </summary>
		public Int64 ID { get; set; }

		/// <summary>
		/// Gets or sets the ID of the stock order.
		/// </summary>
		public Int64 StockOrderID { get; set; }

		/// <summary>
		/// Gets or sets the ID of the stock order line.
		/// </summary>
		public Int64 StockOrderLineID { get; set; }

		/// <summary>
		/// Gets or sets the quantity ordered.
		/// </summary>
		public Double QtyOrdered { get; set; }

		/// <summary>
		/// Gets or sets the SOH quantity ordered.
		/// </summary>
		public Double SOHQtyOrdered { get; set; }

		/// <summary>
		/// Gets or sets the quantity received.
		/// </summary>
		public Double QtyReceived { get; set; }

		/// <summary>
		/// Gets or sets the SOH quantity received.
		/// </summary>
		public Double SOHQtyReceived { get; set; }

		/// <summary>
		/// Gets or sets the use-by date.
		/// </summary>
		public DateTime UseByDate { get; set; }

		/// <summary>
		/// Gets or sets the manufacturing date.
		/// </summary>
		public DateTime MfgDate { get; set; }

		/// <summary>
		/// Gets or sets the serial or batch number.
		/// </summary>
		public string SerialBatch { get; set; } = "";

		/// <summary>
		/// Gets or sets the notes.
		/// </summary>
		public string Notes { get; set; } = "";

		/// <summary>
		/// Gets or sets the grade ID.
		/// </summary>
		public Int64 GradeID { get; set; }

		/// <summary>
		/// Gets or sets the bin location ID.
		/// </summary>
		public Int64 BinLocationID { get; set; }

		/// <summary>
		/// Gets or sets the quantity on back order.
		/// </summary>
		public Double QtyBackOrder { get; set; }

		/// <summary>
		/// Gets or sets the quantity confirmed.
		/// </summary>
		public Double QtyConfirmed { get; set; }

		/// <summary>
		/// Gets or sets the SOH quantity confirmed.
		/// </summary>
		public Double SOHQtyConfirmed { get; set; }

		/// <summary>
		/// Gets or sets the unit cost.
		/// </summary>
		public Double UnitCost { get; set; }

		/// <summary>
		/// Gets or sets the flag indicating whether the entry was scanned.
		/// </summary>
		public YesNoType ScannedFlag { get; set; }

		/// <summary>
		/// Gets or sets the PDA quantity received.
		/// </summary>
		public Double PDAQtyReceived { get; set; }

		/// <summary>
		/// Gets or sets the package ID.
		/// </summary>
		public Int64 PackageID { get; set; }

		/// <summary>
		/// Gets or sets a value indicating whether to include a slip sheet.
		/// </summary>
		public YesNoType IncludeSlipSheet { get; set; }

		/// <summary>
		/// Gets or sets the stock notes ID.
		/// </summary>
		public Int64 StockNotesID { get; set; }

		/// <summary>
		/// Gets or sets the original quantity received.
		/// </summary>
		public decimal _OrigQtyReceived { get; set; }

		/// <summary>
		/// Backing field for the lazily created original batch line snapshot.
		/// </summary>
		private cls_StockOrderBatchDetail _origBatchLine;

		/// <summary>
		/// Gets or sets the original batch line.
		/// </summary>
		[JsonIgnore]
		public cls_StockOrderBatchDetail _OrigBatchLine
		{
			// Never returns null: the first read creates an empty instance, so callers can read
			// fields of the original without a null check.
			get
			{
				if (_origBatchLine == null)
				{
					// An empty default has every quantity at zero and every ID at zero.
					_origBatchLine = new cls_StockOrderBatchDetail();
				}
				return _origBatchLine;
			}
			// Assigning null is allowed and only resets the lazy default for the next read.
			set
			{
				_origBatchLine = value;
			}
		}

		/// <summary>
		/// Gets or sets the package number ID.
		/// </summary>
		public Int64 _PackageNumberID { get; set; }

		/// <summary>
		/// Creates a clone of the cls_StockOrderBatchDetail object.
		/// </summary>
		/// <returns>A copy of the cls_StockOrderBatchDetail object with cloned stock order answers.</returns>
		public cls_StockOrderBatchDetail Clone()
		{
			// MemberwiseClone copies every field shallowly, including the reference held in the
			// original batch line field, so the clone shares that object with this one.
			cls_StockOrderBatchDetail n = (cls_StockOrderBatchDetail)MemberwiseClone();
			// Enumerates this instance's answers while the clone is given its own list below.
			IEnumerator<cls_StockOrderAnswer> an = StockOrderAnswers.GetEnumerator();

			// Without a new list the clone would share the same list object, and adding to one
			// would change both.
			n.StockOrderAnswers = new List<cls_StockOrderAnswer>();
			// An empty answer list yields an empty list on the clone.
			while (an.MoveNext())
			{
				// Each answer is cloned so edits to the copy's answers do not reach this
				// instance's answers.
				n.StockOrderAnswers.Add(an.Current.Clone());
			}

			return n;
		}

		/// <summary>
		/// Gets or sets the list of stock order answers.
		/// </summary>
		[Field(Sync = false)]
		public List<cls_StockOrderAnswer> StockOrderAnswers { get; set; } = new List<cls_StockOrderAnswer>();
	}	
}
