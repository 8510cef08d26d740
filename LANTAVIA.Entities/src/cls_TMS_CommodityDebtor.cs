/*
 * Data record linking a commodity to a debtor with block and allow flags, an active flag, audit
 * fields and underscore commodity and debtor codes.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_TMS_CommodityDebtor
    {
        public Int64 ID { get; set; }
        public Int64 CommodityID { get; set; }
        public string _CommodityCode { get; set; } = "";
        public Int64 DebtorID { get; set; }
        /// <summary>
        /// BlockUse starts at default(YesNoType), while AllowUse and Active start at Yes.
        /// </summary>
        public YesNoType BlockUse { get; set; }
        public string _DebtorCode { get; set; } = "";
        public YesNoType AllowUse { get; set; } = YesNoType.Yes;
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public Int64 LastUserID { get; set; }
    }
}
