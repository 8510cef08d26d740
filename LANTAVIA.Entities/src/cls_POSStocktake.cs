/*
 * Holds a stocktake's ID, snapshot number, status ID and workflow status. It exposes three flags
 * that permit or block actions depending on Status. StocktakeStatusID and Status are stored
 * separately, so setting one does not change the other.
 */
namespace LANTAVIA.Entities
{
    using System.ComponentModel;

    public class cls_POSStocktake : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        #region Properties
        [Bindable(true)]
        public long ID { get { return _lID; } set { _lID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ID")); } }
        [Bindable(true)]
        public string SnapshotNo { get { return _sSnapshotNo; } set { _sSnapshotNo = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("SnapshotNo")); } }
        [Bindable(true)]
        public long StocktakeStatusID { get { return _lStocktakeStatusID; } set { _lStocktakeStatusID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("StatusID")); } }
        [Bindable(true)]
        public bool CanPrintCountSheets { get { return _eStatus == eStocktakeStatus.New; } }
        /// <summary>
        /// True in both New and InputCounts. A New stocktake therefore allows both printing count
        /// sheets and entering counts, while SummaryReport allows only updating.
        /// </summary>
        [Bindable(true)]
        public bool CanEnterCount { get { return _eStatus == eStocktakeStatus.New || _eStatus == eStocktakeStatus.InputCounts; } }
        [Bindable(true)]
        public bool CanUpdateStocktake { get { return _eStatus == eStocktakeStatus.SummaryReport; } }
        /// <summary>
        /// The setter announces the three dependent flags rather than "Status" itself. These
        /// computed flags have no setters, so this is the only place their change events come from.
        /// </summary>
        public eStocktakeStatus Status { get { return _eStatus; } set { _eStatus = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CanPrintCountSheets")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CanEnterCount")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CanUpdateStocktake")); } }
        #endregion

        #region Local variables
        private long _lID;
        private string _sSnapshotNo="";
        private long _lStocktakeStatusID;
        private eStocktakeStatus _eStatus;

        #endregion
    }
}
