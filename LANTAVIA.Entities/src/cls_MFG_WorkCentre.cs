/*
 * A work centre with its warehouses and bins and its ordered list of preferred shifts; Clone makes
 * a shallow copy.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Manufacturing work centre with its preferred shifts.
    /// </summary>
    public class cls_MFG_WorkCentre
    {
        public long ID { get; set; }
        public string Code { get; set; } = "";
        public long ComponentsWhsID { get; set; }
        public string Description { get; set; } = "";
        public long FinGoodsBinID { get; set; }
        public long FinGoodsWhsID { get; set; }
        public long GroupJobComplete { get; set; }
        public List<cls_MFG_WorkCentreShift> PreferredShifts { get; set; } = new List<cls_MFG_WorkCentreShift>();
        public YesNoType _NonSpecificLabour { get; set; }

        /// <summary>
        /// MemberwiseClone copies the PreferredShifts reference, not the list, so adding or
        /// removing shifts on the copy also changes the original.
        /// </summary>
        public cls_MFG_WorkCentre Clone()
        {
            return (cls_MFG_WorkCentre)this.MemberwiseClone();
        }
    }
}
