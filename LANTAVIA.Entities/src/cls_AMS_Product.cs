/*
 * Describes an asset product with its category, its descriptive text, and default book and tax
 * depreciation method, rate and years, plus GL account and supplier IDs.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities;

public class cls_AMS_Product
{
    public long ID { get; set; }

    public long CategoryID { get; set; }

    public string Code { get; set; } = "";

    public string Description { get; set; } = "";

    public string Manufacturer { get; set; } = "";

    public string Brand { get; set; } = "";

    public string Model { get; set; } = "";

    public long BookDeprMethodID { get; set; }

    public double BookDeprRate { get; set; }

    public double BookDeprYears { get; set; }

    public long TaxDeprMethodID { get; set; }

    public double TaxDeprRate { get; set; }

    public double TaxDeprYears { get; set; }

    public YesNoType TaxSameAsBook { get; set; }

    /// <summary>
    /// Active is the only YesNoType here with an explicit default, Yes; TaxSameAsBook starts at the
    /// enum's zero member.
    /// </summary>
    public YesNoType Active { get; set; } = YesNoType.Yes;

    public long GLAccountID { get; set; }

    public long SupplierID { get; set; }

    public DateTime CreatedDate { get; set; }

    public DateTime LastUpdated { get; set; }

    public long LastUserID { get; set; }
}
