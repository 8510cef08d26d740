/*
 * Bundles user search criteria: search type, key text, an active-only filter and sort order.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_SearchUser_OptionTypes
    {
        public SearchUser_Types SearchType { get; set; }
        public bool ActiveOnly { get; set; }
        public string SearchKey { get; set; } = "";
        public SearchUser_OrderByTypes SortBy { get; set; }
    }
}
