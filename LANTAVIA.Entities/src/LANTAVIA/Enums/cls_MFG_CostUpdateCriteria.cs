/*
 * Carries the filter and option values for a cost update as one object with settable properties
 * and no behaviour. It is declared in the LANTAVIA.Enums namespace, so callers need that using
 * directive.
 */
namespace LANTAVIA.Enums;

public class cls_MFG_CostUpdateCriteria
{
    public DateTime CostDate { get; set; }
    public long ReportingGroupID { get; set; }
    public long ProductGroupID { get; set; }
    public long ProductID { get; set; }
    public DateTime UpToDate { get; set; }
    public bool SinceManufactured { get; set; }
    public long UpdateID { get; set; }
    public int NumDigitsRounding { get; set; }
    /// <summary>
    /// DrillDownFormulas is a YesNoType, unlike the bool flags around it.
    /// </summary>
    public YesNoType DrillDownFormulas { get; set; }
    public bool IsCustomerCost { get; set; }
    public bool FormulaMode { get; set; }
    public long CustomerID { get; set; }
    public bool CustomerOnly { get; set; }
    public int ProductCount { get; set; }
}
