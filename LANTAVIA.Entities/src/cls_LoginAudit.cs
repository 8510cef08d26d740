/*
 * One login audit row: the user, IP address, machine, version number, and the login and logout
 * times.
 */
using System;

namespace LANTAVIA.Entities
{
	public class cls_LoginAudit
	{
		public long ID { get; set; }
		public long UserID { get; set; }
		public string IPAddress { get; set; } = "";
		public string MachineName { get; set; } = "";
		public string VersionNumber { get; set; } = "";
		public DateTime LoginTime { get; set; }
		public DateTime LogoutTime { get; set; }
	}
}
