/*
 * Holds a tree-list element that belongs to a POS group, and both table attributes map it to
 * POSTreeList. Name, Description and the group key are marked to sync, with the key resolved
 * through a GUID lookup on POSGroup. ReferenceTypeID and the data bindings carry Sync = false.
 */
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    #region cls_POSAttribute

    [cls_Sync.Table("POSTreeList", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSTreeList")]
    /// <summary>
    /// Class for POSAttribute TreeList<br></br>
    /// Naming/Search : POSTreeList
    /// </summary>
	public class cls_POSTreeList : cls_POSAttributeBase
    {
        /// <summary>
        /// Name and Description default to "" so they are non-null on a fresh instance.
        /// </summary>
        private string _sName = "";
        private string _sDescription = "";
        private List<cls_POSDataBinding> _lstDataBinding = new List<cls_POSDataBinding>();

        #region Properties

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID { get; set; }

        /// <summary>
        /// This is hidden with new so that the Sync = false attribute attaches to this type's
        /// member. Both accessors delegate to the base, which keeps a single shared value.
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
        /// The list is initialised empty. The setter swaps in the given list reference as is, and
        /// that reference may be null.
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
