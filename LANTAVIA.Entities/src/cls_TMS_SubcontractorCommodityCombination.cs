/*
 * Links one further commodity ID to a parent subcontractor commodity row.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_SubcontractorCommodityCombination
{
    public long ID { get; set; }

    public long SubcontractorCommodityID { get; set; }

    public long CommodityID { get; set; }
}
