/*
 * Holds one manual charge on a stock snapshot: charge type, product group, quantity, rate, UOM,
 * line total, receiver and notes.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_WMS_StockSnapshotManualCharge 
	{
		public long ID { get; set; }
		public long PrincipalID { get; set; }
		public long StockSnapshotID { get; set; }
		public long ChargeTypeID { get; set; }
		public long ProductGroupID { get; set; }
		public double ChargeQuantity { get; set; }
		public double ChargeRate { get; set; }
		public long UOMID { get; set; }
		public double LineTotal { get; set; }
		public long ReceiverID { get; set; }
		/// <summary>
		/// This flag has no default here; it starts false.
		/// </summary>
		public bool _IsDeleted { get; set; }
		public string Notes { get; set; } = "";
	}

}
