/*
 * Plain data holder pairing one consignment line's weight and weight limit with the rate that
 * applies.
 */
namespace LANTAVIA.Entities
{
  public class cls_ConsignmentLineRate
  {
    public long ConsignmentLineID { get; set; }
    public string LineNumber { get; set; }
    public decimal Weight { get; set; }
    public decimal WeightLimit { get; set; }
    
    public decimal Rate { get; set; }
  }
}
