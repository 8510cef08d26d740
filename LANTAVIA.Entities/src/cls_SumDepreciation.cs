/*
 * Holds accumulated book and tax depreciation alongside the last depreciation date.
 */
namespace LANTAVIA.Entities;

public class cls_SumDepreciation
{
    public double BookDeprAccum { get; set; }

    public double TaxDeprAccum { get; set; }

    public DateTime LastDeprDate { get; set; }
}
