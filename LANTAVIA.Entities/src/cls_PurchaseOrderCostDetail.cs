/*
 * Holds one cost applied to a purchase order line: the cost and cost-method keys, a level, a
 * basis, three rates and the result. It does no calculation of its own.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_PurchaseOrderCostDetail
	{
		public long ID { get; set; }
		public long PurchaseOrderID { get; set; }
		public long PurchaseOrderLineID { get; set; }
		public long PurchaseCostID { get; set; }
		public long PurchaseCostMethodID { get; set; }
		public int CostMethodENum { get; set; }
		public int CostLevel { get; set; }
		public double CostBasis { get; set; }
		public double Rate1 { get; set; }
		/// <summary>
		/// How Rate1, Rate2Multiply and Rate3Divide combine into CostResult is not worked out in
		/// this class; it only stores the inputs and the result.
		/// </summary>
		public YesNoType Rate1IsPercent { get; set; }
		public double Rate2Multiply { get; set; }
		public double Rate3Divide { get; set; }
		public double CostResult { get; set; }
		public YesNoType Active { get; set; } = YesNoType.Yes;
        public double _CostPerUnit { get; set; }
		public string _CostCode { get; set; } = "";
        public string _CostDescription { get; set; } = "";
        public string _CostMethodCode { get; set; } = "";
        public string _CostMethodDescription { get; set; } = "";
        public int _DisplaySequence { get; set; }

        /// <summary>
        /// Unlike the other strings here, the three rate descriptions have no initializer and start
        /// as null.
        /// </summary>
        public string _CostRate1Des { get; set; }
        public string _CostRate2Des { get; set; }
        public string _CostRate3Des { get; set; }
    }
}
