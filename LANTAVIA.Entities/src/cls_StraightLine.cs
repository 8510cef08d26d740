/*
 * Groups the purchase, residual and accumulated depreciation values with the current, last and end
 * dates for a straight-line calculation.
 */
namespace LANTAVIA.Entities;

public class cls_StraightLine
{
    public double PurchaseValue { get; set; }
    public double ResidualValue { get; set; }
    public double AccumDepr { get; set; }

    public DateTime DeprDate { get; set; }

    public DateTime LastDeprDate { get; set; }

    public DateTime DeprDateEnd { get; set; }
}
