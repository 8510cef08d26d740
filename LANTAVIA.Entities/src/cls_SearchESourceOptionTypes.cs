/*
 * Three option structs, each pairing a search type enum with a search key. The user-group variant
 * adds an active-only flag, an ID to leave out and a sort order.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public struct SearchUserGroup_FunctionGroup_OptionTypes
    {
        public SearchUserGroup_FunctionGroup_Types SearchType { set; get; }
        public string SearchKey { get; set; }
    }

    /// <summary>
    /// As a struct, its default value has a null SearchKey, ActiveOnly false and ExceptID 0.
    /// </summary>
    public struct SearchUserGroup_OptionTypes
    {
        public SearchUserGroup_Types SearchType { set; get; }
        public string SearchKey { get; set; }
        public bool ActiveOnly { get; set; }
        public long ExceptID { get; set; }
        public SearchUserGroup_SortByTypes SortBy { get; set; }
    }

    public struct SearchUser_UserGroup_OptionTypes
    {
        public SearchUser_UserGroup_Types SearchType { set; get; }
        public string SearchKey { get; set; }
    }
}
