/*
 * Identifies a GL account by two numeric IDs and its account number string.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// GL account.
    /// </summary>
    public class cls_FMS_GL_Account
    {
        public long ID { get; set; }
        public long AccountID { get; set; }
        public string GL_AccountNo { get; set; } = "";
    }
}
