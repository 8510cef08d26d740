/*
 * Pairs a pricing code parameter with its pricing header, and both are created empty on
 * construction.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
  public class cls_Pricing
    {
    
    public cls_Param PricingCodeInfo { get; set; } = new cls_Param();
    public cls_PricingHeader Pricing { get; set; } = new cls_PricingHeader();
    }
}
