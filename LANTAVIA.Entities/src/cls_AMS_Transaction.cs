/*
 * Captures an asset's details as one transaction row: the asset and parent IDs, location and GL
 * references, purchase values, and book and tax depreciation settings, plus a TypeID and the
 * acting user.
 */
namespace LANTAVIA.Entities;

public class cls_AMS_Transaction
{
    public long ID { get; set; }

    public long TypeID { get; set; }

    public DateTime TranDate { get; set; }

    public long AssetID { get; set; }

    public long ParentID { get; set; }

    public long ProductID { get; set; }

    public long LocationID { get; set; }

    public long DepartmentID { get; set; }

    public long GLLocationID { get; set; }

    public long GLAccountID { get; set; }

    public DateTime PurchaseDate { get; set; }

    public double PurchaseCost { get; set; }

    public double ResidualValue { get; set; }

    public long BookDeprMethodID { get; set; }

    public double BookDeprRate { get; set; }

    public DateTime BookDeprStartDate { get; set; }

    public DateTime BookDeprEndDate { get; set; }

    /// <summary>
    /// Unlike cls_AMS_Asset, this class has no year-to-date initial depreciation, disposal or text
    /// fields, so only the members shown here are carried with a transaction.
    /// </summary>
    public double BookDeprInitial { get; set; }

    public long TaxDeprMethodID { get; set; }

    public double TaxDeprRate { get; set; }

    public DateTime TaxDeprStartDate { get; set; }

    public DateTime TaxDeprEndDate { get; set; }

    public double TaxDeprInitial { get; set; }

    public long UserID { get; set; }
}
