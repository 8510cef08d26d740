/*
 * Groups the values for a depreciation calculation: initial and year-to-date amounts, start and
 * end dates, GL year bounds and IDs, and a GL calendar period.
 */
namespace LANTAVIA.Entities;

public class cls_DeprCalcValues
{
    public double PurchaseValue { get; set; }

    public double ResidualValue { get; set; }

    public double AccumDepr { get; set; }

    public double InitialDepr { get; set; }

    public double YTDDepr { get; set; }

    public double DeprRate { get; set; }

    public DateTime LastDeprDate { get; set; }

    public DateTime DeprStartDate { get; set; }

    public DateTime DeprEndDate { get; set; }

    public DateTime GLYearStartDate { get; set; }

    public DateTime GLYearEndDate { get; set; }

    public long StartGLYearID { get; set; }

    public long EndGLYearID { get; set; }

    /// <summary>
    /// Period has no initialiser and stays null until it is assigned.
    /// </summary>
    public cls_FMS_GL_Calendar Period { get; set; }
}
