/*
 * Stores cost rates for a purchase cost, keyed by product, supplier, incoterm, order type and
 * package type, with audit fields. It uses the same Rate1, Rate1IsPercent, Rate2Multiply and
 * Rate3Divide members as a purchase order cost detail.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_PurchaseOrderCostDetailTemplate
	{
		public long ID { get; set; }
		public long ProductID { get; set; }
		public long SupplierID { get; set; }
		public long IncotermID { get; set; }
		public long PurchaseCostID { get; set; }
		public double Rate1 { get; set; }
		public YesNoType Rate1IsPercent { get; set; }
		public double Rate2Multiply { get; set; }
		public double Rate3Divide { get; set; }
		public YesNoType Active { get; set; } = YesNoType.Yes;
		public DateTime LastUpdated { get; set; }
		public long UpdatedByID { get; set; }
		public long OrderTypeID { get; set; }
		public long PackageTypeID { get; set; }
		
	}
}
