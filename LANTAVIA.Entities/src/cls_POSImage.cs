/*
 * Holds an image element that belongs to a POS group, and both table attributes map it to
 * POSImage. Name, Description and the group key are marked to sync, with the group key resolved
 * through a GUID lookup on POSGroup. ReferenceTypeID and the bindings are flagged Sync = false.
 */
using LANTAVIA.Enums;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
    #region cls_POSAttribute

    [cls_Sync.Table("POSImage", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSImage")]
    /// <summary>
    /// Class for POSAttribute Images<br></br>
    /// Naming/Search : POSImage
    /// </summary>
	public class cls_POSImage : cls_POSAttributeBase
    {

        /// <summary>
        /// Starting as empty strings means Name and Description read as "" rather than null until a
        /// caller assigns null.
        /// </summary>
        private string _sName = "";
        private string _sDescription = "";
        private List<cls_POSDataBinding> _lstDataBinding = new List<cls_POSDataBinding>();

        #region Properties

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID { get; set; }

        /// <summary>
        /// This is redeclared with new only so it can carry its own Sync = false attribute. Get and
        /// set forward to the base, so both names share one stored value.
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
        /// The list starts empty. The setter stores whatever reference it is given, including null.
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
