/*
 * Holds an ID and a notes string that defaults to empty.
 */
namespace LANTAVIA.Entities;

public class cls_WMS_StockNotes
{
    public long ID { get; set; }
    public string Notes { get; set; } = "";
}
