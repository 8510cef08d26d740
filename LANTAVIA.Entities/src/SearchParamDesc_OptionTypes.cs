/*
 * Holds the options for a parameter description search: the search type and key, a group filter
 * and two flags.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class SearchParamDesc_OptionTypes
    {
        public SearchParamDesc_Types        SearchType;
        public string                       SearchKey          = "";
        public long                         GroupID            = -1;
        public bool                         EditableOnly       = false;
		public bool                         MinFields          = false;
    }
}
