/*
 * Line record with WidgetID and ProductID; Textifled1 starts as an empty string.
 */
namespace LANTAVIA.Entities
{
    public class cls_WidgetLine
    {
        public long ID { get; set; }
        public long WidgetID { get; set; }
        public long ProductID { get; set; }
        public string Textifled1 { get; set; } = "";
    }
}
