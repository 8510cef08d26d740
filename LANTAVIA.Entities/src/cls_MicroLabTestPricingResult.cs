/*
 * Result of pricing a lab test: a message, the test cost and its effective date, a total cost, and
 * whether a test cost was found.
 */
using System;

namespace LANTAVIA.Entities
{
  public class cls_MicroLabTestPricingResult
  {
        
        public string Message { get; set; } = "";
        public decimal TestCost { get; set; } = 0;
        public DateTime TestCostEffectiveDate { get; set; }
        public decimal TotalCost { get; set; } = 0;
    public bool TestCostFound { get; set; }
  }
}
