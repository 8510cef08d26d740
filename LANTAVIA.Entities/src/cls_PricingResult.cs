/*
 * Carries a pricing outcome: a found flag, variable, fixed and minimum amounts, a message and an
 * effective date.
 */
namespace LANTAVIA.Entities;

public class cls_PricingResult
{
    public bool PriceFound { get; set; }
    public decimal VariableValue { get; set; }
    public decimal FixedValue { get; set; }
    public decimal MinimumValue { get; set; }
    public string Message { get; set; } = "";
    public DateTime EffectiveDate { get; set; }
}
