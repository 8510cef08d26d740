/*
 * Pairs book and tax depreciation figures, each with accumulated, year-to-date and calculated
 * amounts, an int method and a manual flag. It also holds the last depreciation date and the GL
 * year bounds.
 */
namespace LANTAVIA.Entities;

public class cls_DepreciationValues
{
    public double BookDeprAccum { get; set; }

    public double BookDeprYTD { get; set; }

    public double BookDeprCalc { get; set; }

    public int BookDeprMethod { get; set; }

    public bool BookDeprManual { get; set; }

    public double TaxDeprAccum { get; set; }
    public double TaxDeprYTD { get; set; }
    public double TaxDeprCalc { get; set; }
    public int TaxDeprMethod { get; set; }
    public bool TaxDeprManual { get; set; }

    public DateTime LastDeprDate { get; set; }

    public DateTime GLYearStartDate { get; set; }

    public DateTime GLYearEndDate { get; set; }

    /// <summary>
    /// Period is null until it is set.
    /// </summary>
    public cls_FMS_GL_Calendar Period { get; set; }
}
