/*
 * Holds one imported subcontractor manifest cost row with its codes, invoice number and upload
 * time, plus the looked-up IDs and any error text.
 */
namespace LANTAVIA.Entities;

public class cls_TMS_SubcontractorManifestImport
{
    public long ID { get; set; }
    public string SubcontractorCode { get; set; } = "";
    public string ManifestNo { get; set; } = "";
    public string InvoiceNo { get; set; } = "";
    public decimal Cost { get; set; }
    /// <summary>
    /// Takes local DateTime.Now when the object is constructed, not when it is later used.
    /// </summary>
    public DateTime UploadDateTime { get; set; } = DateTime.Now;

    /* Read-only fields */

    public long _SubcontractorID { get; set; }
    public long _ManifestID { get; set; }
    /// <summary>
    /// _ImportErrors has no initialiser and is null until set.
    /// </summary>
    public string _ImportErrors { get; set; }
}
