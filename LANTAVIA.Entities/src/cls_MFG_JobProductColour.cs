/*
 * Records a colour or material choice for one product colour object on a job. It has int flags for
 * all-materials and auto-substitution, and Active defaults to Yes. The hidden members hold a
 * target colour and material. They also hold a list of clsJobProductSubstitution rows that belong
 * with this choice, empty on a new instance.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_MFG_JobProductColour
    {
        #region Fields
        public long ID { get; set; }
        public long JobID { get; set; }
        public long ProductColourObjectID { get; set; }
        public long ProductMaterialID { get; set; }
        public int IsAllMaterials { get; set; }
        public long ProductColourID { get; set; }
        public int AutoSubstituteOnChangeOfColour { get; set; }
        public YesNoType Active { get; set; } = YesNoType.Yes;
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        #endregion

        #region Hidden fields

        public long _ChangeToProductColourID { get; set; }
        public long _ChangeToProductMaterialID { get; set; }
        
        public List<clsJobProductSubstitution> _lstJobProductSubstitutions { get; set; } = new List<clsJobProductSubstitution>();
        
        #endregion
    }
}
