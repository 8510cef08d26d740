/*
 * Maps a named database field to grid header text and a column width.
 */
namespace LANTAVIA.Entities;

public class cls_GridTranslation
{
    public long ID { get; set; }
    public string Name { get; set; } = "";
    public string DBFieldName { get; set; } = "";
    public string HeaderText { get; set; } = "";
    public int ColWidth { get; set; }
}
