/*
 * Pairs a double Amount with the asset, depreciation, category, GL location and GL account IDs.
 */
namespace LANTAVIA.Entities;

public class cls_AMSDistribution
{
    public long AssetDeprID { get; set; }

    public long AssetID { get; set; }

    public double Amount { get; set; }

    public long CategoryID { get; set; }

    public long GLLocationID { get; set; }

    public long GLAccountID { get; set; }
}
