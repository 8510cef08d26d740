/*
 * Works as a bindable view of a gift card at the till, holding the card number, amounts, balances,
 * an inactive flag and a top-up message. HasGiftCard is derived from the card number, so the
 * CardNo setter raises its notification too. The expiry date is bound through ExpiryDateString.
 * That property treats 1 January 1900 or any earlier year as "no expiry" and shows it as an empty
 * string. ExpiryDate itself is a plain auto property: setting it directly raises no notification.
 * A new instance's default DateTime also shows as empty.
 */
using System.ComponentModel;

namespace LANTAVIA.Entities
{
    public class cls_POSGiftCard : INotifyPropertyChanged
    {
        /// <summary>
        /// Starts null, so HasGiftCard is false until a card number is set.
        /// </summary>
        private string _sCardNo;
        private string _sTopupMessage;
        private decimal _decAmount;
        private decimal _decBalance;
        private decimal _decPointBalance;
        private decimal _decLoyaltyBalance;
        private bool _bIsInactive;

        public event PropertyChangedEventHandler PropertyChanged;

        [Bindable(true)]
        public string CardNo
        {
            get { return _sCardNo; }
            set { _sCardNo = value; 
                  PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(CardNo)));
                  // Raised because HasGiftCard is computed from the card number and has no setter
                  // of its own.
                  PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(HasGiftCard)));
            }
        }

        [Bindable(true)]
        public decimal Amount
        {
            get { return _decAmount; }
            set { _decAmount = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Amount))); }
        }

        [Bindable(true)]
        public decimal Balance
        {
            get { return _decBalance; }
            set { _decBalance = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Balance))); }
        }

        [Bindable(true)]
        public string ExpiryDateString
        {
            get {

                // The year comes from the current culture's calendar. Any year up to 1900,
                // including the 1900-01-01 written by the setter and DateTime's default, gives an
                // empty string.
                if (System.Threading.Thread.CurrentThread.CurrentCulture.Calendar.GetYear(ExpiryDate) <= 1900)
                    return "";
                
                // Always formats day/month/year regardless of culture.
                return ExpiryDate.ToString("dd/MM/yyyy"); 
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    // An empty input stores the 1900-01-01 marker that the getter maps back to an
                    // empty string.
                    ExpiryDate = new DateTime(1900,1,1);
                }
                else
                {
                    // Parses using the current culture; text that cannot be read as a date throws
                    // FormatException.
                    ExpiryDate = Convert.ToDateTime(value);
                }
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ExpiryDateString)));
            }
        }

        [Bindable(true)]
        public decimal PointBalance
        {
            get { return _decPointBalance; }
            set { _decPointBalance = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(PointBalance))); }
        }

        [Bindable(true)]
        public decimal LoyaltyBalance
        {
            get { return _decLoyaltyBalance; }
            set { _decLoyaltyBalance = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(LoyaltyBalance))); }
        }

        [Bindable(true)]
        public bool IsInactive
        {
            get { return _bIsInactive; }
            set { _bIsInactive = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(IsInactive))); }
        }

        [Bindable(true)]
        public bool HasGiftCard
        { 
            get 
            {
                // True once the card number is non-empty, for example "123" gives true while null
                // or "" gives false.
                return !String.IsNullOrEmpty(_sCardNo);
            }          
        }

        [Bindable(true)]
        public string TopupMessage
        {
            get { return _sTopupMessage; }
            set { _sTopupMessage = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TopupMessage))); }
        }

        public Int64 ID { get; set; }

        public DateTime ExpiryDate { get; set; }
    }
}
