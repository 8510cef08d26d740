/*
 * Outcome of looking up a table value through its parent or child: the value found, whether a
 * search ran, which exact match succeeded, the child value, and the parent's code and description.
 */
namespace LANTAVIA.Entities
{
  public class cls_TableParentInfo
  {
    public long ValueID { get; set; }
    public bool SearchAttempted { get; set; }
    public bool MatchedUsingParentExact { get; set; }
    public bool MatchedUsingChildExact { get; set; }
    public long ChildValueID { get; set; }
    public string ParentCode { get; set; } = "";
    public string ParentDescription { get; set; } = "";
  }
}
