/*
 * Mutable holder for delivery charge calculation values: tax ID and rate, delivery condition as
 * ID, enum and description, delivery count, charge rate, charge weight and subtotal.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
  public class cls_FD_CalcVariables
  {

    public long TaxID { get; set; }
    public decimal TaxRate { get; set; }
    public long DeliveryConditionID { get; set; }
    public eFD_DeliveryCondition DeliveryCondition { get; set; }
    public string DeliveryConditionDesc { get; set; } = "";
    public int Deliveries { get; set; }
    public decimal ChargeRate { get; set; }
    public decimal ChargeWeight { get; set; }
    public decimal SubTotal { get; set; }

  }
}
