/*
 * Holds a purchase order instruction text with its code, description, sort order, default and
 * auto-print settings, warehouse and print position. Active starts at 1, Sorting and IsDefault at
 * 0, and IsAutoPrint at the enum's zero value.
 */
using System;

using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_PurchaseOrderInstruction
	{
		public long ID { get; set; }
		public string Code { get; set; } = "";
		public string Description { get; set; } = "";
		public int Active { get; set; } = 1;
		public int Sorting { get; set; } = 0;
		public int IsDefault { get; set; }
		public string Instruction { get; set; } = "";
		public long CreatedBy { get; set; }
		public DateTime CreateDate { get; set; }
		public long UpdatedBy { get; set; }
		public DateTime LastUpdated { get; set; }
		public YesNoType IsAutoPrint { get; set; } = 0;
		public long WarehouseID { get; set; }
		public int PrintPosition { get; set; }
	}
}
