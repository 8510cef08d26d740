/*
 * Describes one asset record: its identity, its location and GL references, its purchase and
 * disposal values, and separate book and tax depreciation settings. The underscore-prefixed
 * members are grouped after the record fields. They hold extra values such as an embedded initial
 * depreciation row and the current book and tax depreciation. Strings start empty and dates start
 * at DateTime.MinValue, so an unset date holds that minimum rather than null.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_AMS_Asset
{
    public long ID { get; set; }

    public long ParentID { get; set; }

    public string AssetNo { get; set; } = "";

    public long ProductID { get; set; }

    public long LocationID { get; set; }

    public long DepartmentID { get; set; }

    public long GLLocationID { get; set; }

    public long GLAccountID { get; set; }

    public DateTime PurchaseDate { get; set; }

    public double PurchaseCost { get; set; }

    public double ResidualValue { get; set; }

    public DateTime DisposalDate { get; set; }

    public double DisposalValue { get; set; }

    public long BookDeprMethodID { get; set; }

    public double BookDeprRate { get; set; }

    public DateTime BookDeprStartDate { get; set; }

    public DateTime BookDeprEndDate { get; set; }

    public double BookDeprInitial { get; set; }

    public double BookDeprYTDInitial { get; set; }

    /// <summary>
    /// TaxSameAsBook is a YesNoType, not a bool, and starts at whichever enum member has the value
    /// zero.
    /// </summary>
    public YesNoType TaxSameAsBook { get; set; }

    public long TaxDeprMethodID { get; set; }

    public double TaxDeprRate { get; set; }

    public DateTime TaxDeprStartDate { get; set; }

    public DateTime TaxDeprEndDate { get; set; }

    public double TaxDeprInitial { get; set; }

    public double TaxDeprYTDInitial { get; set; }

    public string Barcode { get; set; } = "";

    public string SerialNo1 { get; set; } = "";

    public string SerialNo2 { get; set; } = "";

    public string Notes { get; set; } = "";

    public DateTime CreatedDate { get; set; }

    public DateTime LastUpdated { get; set; }

    public long LastUserID { get; set; }


    /*
     * Fields to use checking if asset automatically or manually applied 
     */
    public bool _ManualAssetNo { get; set; }

    public string _SubAssetNo { get; set; } = "";

    public long _SubAssetID { get; set; }

    public long _OriginalParentID { get; set; }

    /// <summary>
    /// _InitialDepr is created along with each asset, so it is never null on a new instance, and
    /// its own IDs stay zero until they are set.
    /// </summary>
    public cls_AMS_Depreciation _InitialDepr { get; set; } = new();

    public bool _HasDepreciation { get; set; }

    public bool _Disposed { get; set; }

    public DateTime _LastDeprDate { get; set; }

    public double _BookDeprCurrent { get; set; }

    public double _TaxDeprCurrent { get; set; }

    public string _AssetNoPrefix { get; set; } = "";

    /// <summary>
    /// _InsertMultiple defaults to 1 rather than 0, so a caller that leaves it unset gets a count
    /// of one.
    /// </summary>
    public int _InsertMultiple { get; set; } = 1;
}
