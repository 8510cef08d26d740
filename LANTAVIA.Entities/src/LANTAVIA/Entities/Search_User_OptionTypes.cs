/*
 * SearchType is public, but SearchKey is private, so code outside this struct cannot read or set
 * it.
 */
using LANTAVIA.Enums;
using static System.Text.RegularExpressions.Regex;

namespace LANTAVIA.Entities
{
    public struct Search_User_OptionTypes
    {
        public SearchUser_UserGroup_Types SearchType { get; set; }
        private string SearchKey { get; set; }
    }
}
