/*
 * Gathers FCM headers, FCM details, an export file name and a text buffer for the file content.
 */
using System.Text;

namespace LANTAVIA.Entities
{
	public class cls_FCM_File
	{
		public string Filename_ForExport { get; set; } = "";
		public cls_FCM_Header[] Header { get; set; }
		public cls_FCM_Detail[] Detail { get; set; }

		public StringBuilder FileContent { get; set; } = new StringBuilder();

		/// <summary>
		/// Both arrays start empty, not null, so loops over them need no null check.
		/// </summary>
		public cls_FCM_File()
		{
			Header = new cls_FCM_Header[0];
			Detail = new cls_FCM_Detail[0];
		}
	}
}
