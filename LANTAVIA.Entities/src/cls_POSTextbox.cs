/*
 * Holds a synced POS textbox definition in the POSTextbox table. It belongs to a POS group through
 * a GUID lookup. The textbox has its own name and description, plus locally attached data-binding
 * and click-function lists that are flagged Sync = false and start empty. Its Name and
 * ReferenceTypeID hide the inherited members, which changes their sync flags here.
 */
using System.ComponentModel;

namespace LANTAVIA.Entities
{
    [Table("POSTextbox", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    [cls_POSAttribute.Table("POSTextbox")]
    public class cls_POSTextbox : cls_POSAttributeBase, INotifyPropertyChanged
    {
        private string _sName = "";
        private string _sDescription = "";
        private List<cls_POSDataBinding> _lstDataBinding = new List<cls_POSDataBinding>();
        private List<cls_POSClickFunction> _lstClickFunction = new List<cls_POSClickFunction>();

        [Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_POSGroup", GUIDLookup = true, GUIDLookupTable = "POSGroup")]
        public long POSGroupID { get; set; }

        [Field(Sync = false)]
        public new long ReferenceTypeID
        {
            get
            {
                return base.ReferenceTypeID;
            }
            set
            {
                base.ReferenceTypeID = value;
            }
        }

        [Field(Sync = true)]
        public new string Name
        {
            get
            {
                return _sName;
            }
            set
            {
                _sName = value;
            }
        }

        [Field(Sync = true)]
        public string Description
        {
            get
            {
                return _sDescription;
            }
            set
            {
                _sDescription = value;
            }
        }

        [Field(Sync = false)]
        public List<cls_POSDataBinding> DataBindingList
        {
            get
            {
                return _lstDataBinding;
            }
            set
            {
                _lstDataBinding = value;
            }
        }

        [Field(Sync = false)]
        public List<cls_POSClickFunction> ClickFunctionList
        {
            get
            {
                return _lstClickFunction;
            }
            set
            {
                _lstClickFunction = value;
            }
        }

        public cls_POSTextbox() { }

        public event PropertyChangedEventHandler PropertyChanged;
    }
}
