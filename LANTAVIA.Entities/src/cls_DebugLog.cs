/*
 * A plain data holder for one debug log entry: who logged it, from which file, member and line,
 * when, and with what message, call stack and machine name.
 */
using System;

namespace LANTAVIA.Entities
{
	public class cls_DebugLog
	{

		public long ID { get; set; }
		public long UserID { get; set; }
		public string Version { get; set; } = "";
		public string FilePath { get; set; } = "";
		public string MemberName { get; set; } = "";
		public int LineNumber { get; set; }
		public string CallStack { get; set; } = "";
		public DateTime LogWhen { get; set; }
		public string DebugMessage { get; set; } = "";
		public string MachineName { get; set; } = "";
		
	}
}
