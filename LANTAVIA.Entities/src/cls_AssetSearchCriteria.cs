/*
 * Holds asset search filters as a set of IDs plus a purchase date range.
 */
namespace LANTAVIA.Entities;

public class cls_AssetSearchCriteria
{
    public long lCategoryID { get; set; }

    public long lProductID { get; set; }

    public long lLocationID { get; set; }

    public long lDepartmentID { get; set; }

    public long lGLLocationID { get; set; }

    public long lGLPeriodID { get; set; }

    public DateTime dtePurchDateFrom { get; set; }

    public DateTime dtePurchDateTo { get; set; }

    /// <summary>
    /// Each purchase date bound has a matching bool, because a DateTime always holds a value and
    /// cannot show on its own that it was left unset.
    /// </summary>
    public bool bPurchDateFromChk { get; set; }

    public bool bPurchDateToChk { get; set; }
}
