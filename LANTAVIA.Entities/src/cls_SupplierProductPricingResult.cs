/*
 * Reports a supplier cost lookup: unit cost, its effective date, total cost, a found flag and a
 * message.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SupplierProductPricingResult
    {
        public decimal UnitCost { get; set; }
        public DateTime UnitCostEffectiveDate { get; set; }
        public decimal TotalCost { get; set; }
        public Boolean UnitCostFound { get; set; }
        public string Message { get; set; } = "";
    }
}
