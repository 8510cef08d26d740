/*
 * Records a received quantity, with its SOH counterpart, for one stock order batch at one grade
 * and bin, linked to its order and line by ID.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_StockOrderBatchBin
    {
		public Int64 ID { get; set; }
		
		// STOCKORDER ID
		public Int64 StockOrderID { get; set; }

		// STOCKORDERLINE ID
		public Int64 StockOrderLineID { get; set; }

		// STOCKORDERBATCHID
		public Int64 StockOrderBatchID { get; set; }

		public Int64 GradeID { get; set; }

		public Int64 BinLocationID { get; set; }

		public Double ReceivedQty { get; set; }

		public Double SOHReceivedQty { get; set; }
	}
}
