/*
 * Stores connection settings for one database in a group, with server address, port, database
 * name, user name and password all as strings, plus code, name, notes, active state and audit
 * fields.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_SYN_Database
    {
        public long ID { get; set; }
        public long DatabaseGroupID { get; set; }
        public string Code { get; set; } = "";
        public string Name { get; set; } = "";
        public string DBServerAddress { get; set; } = "";
        /// <summary>
        /// The port is held as a string, so nothing here checks that it is a number.
        /// </summary>
        public string DBServerPortNo { get; set; } = "";
        public string DBName { get; set; } = "";
        public string DBUserName { get; set; } = "";
        public string DBUserPassword { get; set; } = "";
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public string Notes { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long UserID { get; set; }
    }
}
