/*
 * Plain record of a customer's product cost effective from a date, holding a total cost price
 * beside separate labour, overhead, material, external processing and packaging figures, all as
 * doubles.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_CustomerProductCost
	{
		
		public long ID { get; set; }
		
		public long CustomerID { get; set; }
		
		public long ProductID { get; set; }
		
		public DateTime EffectiveDate { get; set; }
		
		public double CostPrice { get; set; }
		
		public DateTime LastUpdated { get; set; }
		
		public long UserID { get; set; }
		
		public double LabourCost { get; set; }
		
		public double OverheadCost { get; set; }
		
		public double MaterialCost { get; set; }
		
		public double ExternalProcCost { get; set; }
		
		public double PackagingCost { get; set; }

	}

}
