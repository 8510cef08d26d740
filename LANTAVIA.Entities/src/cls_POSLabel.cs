/*
 * Holds a label element that belongs to a POS group, and both table attributes map it to POSLabel.
 * The group key, Name and Description are marked to sync, with the group key resolved through a
 * GUID lookup on POSGroup. ReferenceTypeID and the binding list are flagged Sync = false.
 */
using LANTAVIA.Enums;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    #region cls_POSAttribute

    [cls_Sync.Table("POSLabel", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSLabel")]
    /// <summary>
    /// Class for POSAttribute Labels<br></br>
    /// Naming/Search : POSLabel
    /// </summary>
	public class cls_POSLabel : cls_POSAttributeBase
    {
        /// <summary>
        /// With these empty-string defaults, a new label never reports null text unless null is
        /// assigned.
        /// </summary>
        private string _sName = "";
        private string _sDescription = "";
        private List<cls_POSDataBinding> _lstDataBinding = new List<cls_POSDataBinding>();
           
        #region Properties

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID { get; set; }

        /// <summary>
        /// The new modifier hides the inherited property so that it can carry Sync = false here.
        /// Reads and writes pass straight to base.ReferenceTypeID, so no second copy exists.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public new long ReferenceTypeID
        {
            get => base.ReferenceTypeID;
            set => base.ReferenceTypeID = value; 
        }

        [cls_Sync.Field(Sync = true)]
        public string Name
        { 
            get => _sName;
            set => _sName = value; 
        }

        [cls_Sync.Field(Sync = true)]
        public string Description
        { 
            get => _sDescription;
            set => _sDescription = value; 
        }

        /// <summary>
        /// The list begins empty. Assigning replaces the reference outright, and null is accepted.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public List<cls_POSDataBinding> DataBindingList       
        { 
            get => _lstDataBinding;
            set => _lstDataBinding = value; 
        }

        #endregion
    }

    #endregion

}
