// ReSharper disable InconsistentNaming
namespace LANTAVIA.Entities;

/// <summary>
/// Links one CRM category ID to one function group ID under its own ID.
/// </summary>
public class cls_CRM_Category_FunctionGroup
{
    public long ID { get; set; }
    public long CRM_CategoryID { get; set; }
    public long FunctionGroupID { get; set; }
}
