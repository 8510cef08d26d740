/*
 * Outcome of a promotional pricing call: lines to remove by ID, lines to add or update, affected
 * product IDs, available promotions and other pricing results. PricedOK starts true and each list
 * starts empty, so a new result reports success with no changes.
 */
using LANTAVIA.Entities;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
  public class cls_GetPromoPriceResult
  {
        public bool PricedOK { get; set; } = true;
        public List<long> RemoveLines { get; set; } = new List<long>();
        public List<cls_GetPromoPriceResultLine> NewLines { get; set; } = new List<cls_GetPromoPriceResultLine>();
        public List<cls_GetPromoPriceResultLine> UpdateLines { get; set; } = new List<cls_GetPromoPriceResultLine>();
        public List<long> AffectedProducts { get; set; } = new List<long>();
        public List<cls_PromotionPrice> AvailPromotions { get; set; } = new List<cls_PromotionPrice>();
        public List<IMS_PricingResult> OtherPricingResults { get; set; } = new List<IMS_PricingResult>();
    }

}
