/*
 * Models a till reconciliation with these parts: expected balances for cash and three card or
 * payment tenders, the amounts counted or entered against them, new float and banked cash values,
 * and registration and manager-override details. Each tender's discrepancy is its entered amount
 * minus its balance. Discrepancy sums the four, and two flags combine that total with
 * IsRegistered. Money is stored as decimal but exposed as double. Because computed properties
 * cannot raise their own events, each setter also raises PropertyChanged for every computed
 * property that depends on it.
 */
namespace LANTAVIA.Entities
{
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;

    public class cls_POSTill : System.ComponentModel.INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        #region Properties
        [Bindable(true)]
        public double CashBalance { get { return (double)_decCashBalance; } set { _decCashBalance = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CashBalance")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewCashBalance")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewCashBalanceString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Discrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscrepancyString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegisteredAndDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy")); } }
        [Bindable(true)]
        public double EFTPOSBalance { get { return (double)_decEFTPOSBalance; } set { _decEFTPOSBalance = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("EFTPOSBalance")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("EFTPOSAmount")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("EFTPOSDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Discrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscrepancyString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegisteredAndDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy")); } }
        [Bindable(true)]
        public double TyroBalance { get { return (double)_decTyroBalance; } set { _decTyroBalance = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroBalance")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroAmount")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Discrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscrepancyString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegisteredAndDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy")); } }
        [Bindable(true)]
        public double AfterpayBalance { get { return (double)_decAfterpayBalance; } set { _decAfterpayBalance = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("AfterpayBalance")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("AfterpayAmount")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("AfterpayDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Discrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscrepancyString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegisteredAndDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy")); } }
        [Bindable(true)]
        public long NewFloatQuantity { get { return _lNewFloatQuantity; } set { _lNewFloatQuantity = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewFloatQuantity")); } }
        [Bindable(true)]
        public double BankCashValue { get { return (double)_decBankCashValue; } set { _decBankCashValue = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("BankCashValue")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("BankCashValueString")); } }
        [Bindable(true)]
        public long DenominationQuantity { get { return _lDenominationQuantity; } set { _lDenominationQuantity = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DenominationQuantity")); } }
        [Bindable(true)]
        public double NewCashBalance { get { return (double)_decNewCashBalance; } set { _decNewCashBalance = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewCashBalance")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewCashBalanceString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Discrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscrepancyString")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegisteredAndDiscrepancy")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy")); } }
        [Bindable(true)]
        public double NewFloatValue { get { return (double)_decNewFloatValue; } set { _decNewFloatValue = (decimal)value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewFloatValue")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("NewFloatValueString")); } }
        [Bindable(true)]
        public decimal AfterpayAmount { get; set; }
        [Bindable(true)]
        public decimal EFTPOSAmount { get; set; }
        [Bindable(true)]
        public decimal TyroAmount { get; set; }
        [Bindable(true)]
        public string TyroPaymentNo { get; set; }
        [Bindable(true)]
        public string DiscrepancyString { get { return clsNumbers.FormatCurrency((decimal)Discrepancy, 2, 2); } }
        [Bindable(true)]
        public string NewCashBalanceString { get { return clsNumbers.FormatCurrency(_decNewCashBalance, 2, 2); } }
        [Bindable(true)]
        public string BankCashValueString { get { return clsNumbers.FormatCurrency(_decBankCashValue, 2, 2); } }
        [Bindable(true)]
        public string NewFloatValueString { get { return clsNumbers.FormatCurrency(_decNewFloatValue, 2, 2); } }
        [Bindable(true)]
        public bool IsNotRegistered { get { return !_bIsRegistered; } }
        [Bindable(true)]
        public bool IsRegistered { get { return _bIsRegistered; }
            set { _bIsRegistered = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegistered"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsRegisteredAndDiscrepancy"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegistered"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotRegisteredOrNoDiscrepancy"));
            }
        }
        [Bindable(true)]
        public double Discrepancy { get { return ((double)(CashDiscrepancy + EFTPOSDiscrepancy + TyroDiscrepancy + AfterpayDiscrepancy)); } }
        [Bindable(true)]
        public double AfterpayDiscrepancy { get { return (double)(this.AfterpayAmount - _decAfterpayBalance); } }
        [Bindable(true)]
        public double CashDiscrepancy { get { return (double)(this._decNewCashBalance - this._decCashBalance); } }
        [Bindable(true)]
        public double EFTPOSDiscrepancy { get { return (double)(this.EFTPOSAmount - this._decEFTPOSBalance); } }
        [Bindable(true)]
        public double TyroDiscrepancy { get { return (double)(this.TyroAmount - this._decTyroBalance); } }
        [Bindable(true)]
        public bool IsRegisteredAndDiscrepancy { get { return (this._bIsRegistered == true && Discrepancy != 0); } }
        [Bindable(true)]
        public bool IsNotRegisteredOrNoDiscrepancy { get { return (this._bIsRegistered == false || Discrepancy == 0); } }
        [Bindable(true)]
        public string ManagerOverridePassword { get { return _sManagerOverridePassword; } set { _sManagerOverridePassword = value; this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ManagerOverridePassword")); } }
        [Bindable(true)]
        public string ManagerOverrideUsername { get { return _sManagerOverrideUsername; } set { _sManagerOverrideUsername = value; this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ManagerOverrideUsername")); } }

        public long SelectedDenominationID { get; set; }
        public long ID { get; set; }
        public long BankAccountID { get; set; } = 0;
        public long RegisterID { get; set; }
        public long CashDrawerID { get; set; }
        public long CutPaperID { get; set; }
        public long ManagerOverrideID { get; set; } = 0;
        public long PettyCashBankAccountID { get; set; } = 0;//used to distinguish the petty cash account from cash takings account
        /// <summary>
        /// Both quantity backing fields start at 1, matching the public defaults seen through
        /// DenominationQuantity and NewFloatQuantity.
        /// </summary>
        private long _lDenominationQuantity = 1;
        private long _lNewFloatQuantity = 1;
        private string _sManagerOverrideUsername = "";
        private string _sManagerOverridePassword = "";

        /// <summary>
        /// The float, new float and bank cash lists start empty, so callers can add entries without
        /// a null check unless they replace the list.
        /// </summary>
        public List<cls_POSFloat> Float { get; set; } = new List<cls_POSFloat>();
        public List<cls_POSNewFloat> NewFloat { get; set; } = new List<cls_POSNewFloat>();
        public List<cls_POSBankCash> BankCash { get; set; } = new List<cls_POSBankCash>();
        public string PrinterName { get; set; } = "";

        /// <summary>
        /// These decimal backing fields are the values the discrepancy arithmetic uses. They are
        /// converted to double only on the way out.
        /// </summary>
        decimal _decCashBalance;
        decimal _decNewCashBalance;
        decimal _decEFTPOSBalance;
        decimal _decTyroBalance;
        decimal _decAfterpayBalance;
        decimal _decBankCashValue;
        decimal _decNewFloatValue;
        bool _bIsRegistered;

        #endregion
    }
}
