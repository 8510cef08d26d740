/*
 * Value-type user-group record whose members and function groups are ID arrays, with a reference
 * to a separate ML class.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public struct TB_UserGroup
    {
        public long ID { get; set; }
        public string Code { get; set; }
        public string Description { get; set; }
        public string Notes { get; set; }
        public YesNoType Active { get; set; }
        public long ManagerID { get; set; }
        public DateTime CreatedDateTime { get; set; }
        public DateTime LastUpdatedDateTime { get; set; }
        public int IsTouchScreenGroup { get; set; }
        /// <summary>
        /// ML is a class and the arrays are reference types, so copying the struct leaves both
        /// copies sharing the same instances, which are null by default.
        /// </summary>
        public TB_UserGroup_ML ML { get; set; }
        public long[] UserID { get; set; }
        public long[] FunctionGroupID { get; set; }
    }

    public class TB_UserGroup_ML
    {
        public long UserGroupID { get; set; }
        public long LanguageID { get; set; }
    }
}
