/*
 * Describes a register header for a debtor over a date range, holding its detail lines in an array
 * and an embedded cls_FCM_File.
 */
namespace LANTAVIA.Entities;

public class cls_FCMRegisterHeader
{
    public long ID { get; set; }
    public long DebtorID { get; set; }
    public string RegisterNo { get; set; } = "";
    public DateTime DateFrom { get; set; }
    public DateTime DateTo { get; set; }
    public double TotalAmount { get; set; }
    public string Notes { get; set; } = "";
    public long CreatedBy { get; set; }
    public DateTime CreatedDate { get; set; }
    public long StatusID { get; set; }
    public string FCM_File { get; set; } = "";
    public string FCM_Filename { get; set; } = "";

    public cls_FCMRegisterDetail[] Detail { get; set; }

    /* Child Classes */

    public cls_FCM_File FCM { get; set; } = new();

    /// <summary>
    /// The constructor sets Detail to an empty array so it is never null on a new header; since an
    /// array has a fixed length, adding lines means assigning a new array.
    /// </summary>
    public cls_FCMRegisterHeader()
    {
        Detail = Array.Empty<cls_FCMRegisterDetail>();
    }
}
