/*
 * Describes one numbered pricing table line: its type and ID, blank and inactive flags, parameter
 * objects and SQL pieces. It also derives a field name and aliases from PricingTableLineNumber, so
 * each line gets distinct names.
 */
using LANTAVIA.Enums;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    public class cls_PricingTable
    {
        public int PricingTableLineNumber { get; set; }
        public long TableTypeID { get; set; } = 0;
        public long TableID { get; set; } = 0;
        public enumPricingTableType TableTypeEnum { get; set; }
        public bool AllowBlanks { get; set; } = false;
        public bool HideInactive { get; set; } = false;
        public string GetPHFieldName { get { return " _PH_.PricingTableID_" + PricingTableLineNumber.ToString(); } }
        public string GetAlias { get { return "_TABLE" + PricingTableLineNumber.ToString() + "_"; } }
        public string GetMLAlias { get { return "_TABLE_ML" + PricingTableLineNumber.ToString() + "_"; } }
        public string GetMLTemp { get { return "_TEMP" + PricingTableLineNumber.ToString() + "_"; } }

        public cls_Param TableParamClass { get; set; } = new cls_Param();
        public cls_Param TableEnumParamClass { get; set; } = new cls_Param();
        public List<cls_TableSQLInfo> SQLColumns { get; set; } = new List<cls_TableSQLInfo>();
        public string SQLFromJoin { get; set; } = string.Empty;
        public string SQLTableAlias { get; set; } = string.Empty;
        public string SQLMLTableAlias { get; set; } = string.Empty;

        /// <summary>
        /// The copy is shallow, so the clone shares TableParamClass, TableEnumParamClass and the
        /// SQLColumns list with the original.
        /// </summary>
        public cls_PricingTable Clone()
        {
            return (cls_PricingTable)this.MemberwiseClone();
        }
    }
}
