/*
 * Used as the values of cls_TMS_ServiceJob._ItemsForAttention, holding an item ID, a description
 * and two flags.
 */
namespace LANTAVIA.Entities;

public class cls_ItemForAttentionSelection
{
    public long ItemForAttentionID { get; set; }
    public bool Original { get; set; }
    public bool Deleted { get; set; }
    public string Description { get; set; } = "";
}
