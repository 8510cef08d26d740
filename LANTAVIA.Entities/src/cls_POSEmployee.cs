/*
 * Works as a bindable view of the employee using the till, with login state derived entirely from
 * ID. The getters of IsLoggedOn and IsLoggedOff read only ID. Any positive ID counts as logged on;
 * zero or a negative ID counts as logged off. For example, ID = 42 gives IsLoggedOn true, and ID =
 * 0 gives IsLoggedOff true.
 */
using System.ComponentModel;

namespace LANTAVIA.Entities
{
    public class cls_POSEmployee : INotifyPropertyChanged
    {
        private string _sEmployeeNo = "";
        private string _sName = "";
        private string _sEmployeeCardNo = "";
        private long _lID;
        private bool _bIsLoggedOn;
        private decimal _decMaxDiscount;

        public event PropertyChangedEventHandler PropertyChanged;

        [Bindable(false)]
        public Double MaxDiscount { get; set; }

        [Bindable(true)]
        public Int64 ID
        {
            get { return _lID; }
            // Also raises IsLoggedOn and IsLoggedOff, because both are computed from ID and bound
            // controls would otherwise show a stale login state.
            set { _lID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ID))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsLoggedOn))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsLoggedOff))); }
        }

        [Bindable(true)]
        public string Name
        {
            get { return _sName; }
            set { _sName = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Name))); }
        }

        [Bindable(true)]
        public string EmployeeNo
        {
            get { return _sEmployeeNo; }
            set { _sEmployeeNo= value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(EmployeeNo))); }
        }

        [Bindable(true)]
        public string EmployeeCardNo
        {
            get { return _sEmployeeCardNo; }
            set { _sEmployeeCardNo = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(EmployeeCardNo))); }
        }

        [Bindable(true)]
        public Boolean IsLoggedOn
        {
            // Returns a value from ID alone, so setting an ID is what logs an employee on.
            get { return _lID > 0; }
            set { _bIsLoggedOn = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsLoggedOn))); }
        }

        [Bindable(true)]
        public Boolean IsLoggedOff
        {
            get { return !(_lID > 0); }
            set { _bIsLoggedOn = !value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsLoggedOff))); }
        }
    }
}
