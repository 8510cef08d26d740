/*
 * Maps one source column name to a system field for the template given by ImportTemplateID;
 * LineType defaults to 1.
 */
namespace LANTAVIA.Entities
{
	public class cls_ImportTemplateMapping
	{
		public long ID { get; set; }
		public long ImportTemplateID { get; set; }
		public string SourceName { get; set; } = "";
		public string SystemField { get; set; } = "";
		public int LineType { get; set; } = 1;
	}
}
