/*
 * Groups the values for a declining-balance depreciation step: purchase and residual values,
 * accumulated and year-to-date depreciation, a rate, the relevant dates, and the current and final
 * GL year IDs.
 */
namespace LANTAVIA.Entities;

public class cls_DecliningBalance
{
    public double PurchaseValue { get; set; }

    public double ResidualValue { get; set; }

    public double AccumDepr { get; set; }

    public double YTDDepr { get; set; }

    public double DeprRate { get; set; }

    public DateTime DeprDate { get; set; }

    public DateTime LastDeprDate { get; set; }

    public DateTime DeprDateEnd { get; set; }

    public long GLYearID { get; set; }

    public long FinalGLYearID { get; set; }
}
