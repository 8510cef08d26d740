/*
 * Mutable struct of public search fields; as a value type, changes to a copy never reach the
 * caller's instance.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public struct SearchParam_OptionTypes
    {
        public SearchParam_Types SearchType;
        public string SearchKey;
        public string ParamName;
        public bool ActiveOnly;
        public SearchParam_SortByTypes SortBy;
        public bool SortDescending;
        public double Numfield1;
    }
}
