/*
 * Records one depreciation entry for an asset, tied to a GL year and period. It holds separate
 * book and tax amounts, each with its own override flag.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_AMS_Depreciation
{
    public long ID { get; set; }

    public long AssetID { get; set; }

    public DateTime TranDate { get; set; }

    public DateTime DeprDate { get; set; }

    public long GLYearID { get; set; }

    public long GLPeriodID { get; set; }

    public double BookDepr { get; set; }

    public YesNoType BookOverride { get; set; }

    public double TaxDepr { get; set; }

    public YesNoType TaxOverride { get; set; }

    public YesNoType IsDistributed { get; set; }

    public long UserID { get; set; }
}
