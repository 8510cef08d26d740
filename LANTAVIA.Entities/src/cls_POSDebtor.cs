/*
 * Works as a bindable view of a point-of-sale debtor, raising PropertyChanged when a bound value
 * is set. Address and email values are not copied. AddressLine, Suburb, PostCode, StateID,
 * CountryID and EmailAddress read and write the wrapped _typAddress and _typEmail objects. Phone
 * numbers are kept as separate strings. Assigning HomePhone or MobilePhone copies that object's
 * TelephoneNo into the string, and later edits to the string do not flow back to the object.
 * Mobile numbers are reduced to digits on entry. The plain auto properties near the end raise no
 * notifications.
 */
using System.ComponentModel;
using System.Text.RegularExpressions;

namespace LANTAVIA.Entities
{
    public class cls_POSDebtor : INotifyPropertyChanged
    {
        private long _lID;
        private string _sDebtorNo = "";
        private string _sDebtorName = "";
        private string _sDebtorFirstName = "";
        private string _sDebtorSurname = "";
        private cls_Address _typAddress = new cls_Address();
        private cls_Email _typEmail = new cls_Email();
        private string _sHomePhone = "";
        private string _sMobilePhone = "";
        private cls_Telephone _typHomePhone = new cls_Telephone();
        private cls_Telephone _typMobilePhone = new cls_Telephone();
        private long _lHomePhoneTypeID;
        private long _lMobilePhoneTypeID;
        private string _sDebtorSearchString = "";
        private string _sEmailSearchString = "";
        private string _sMobileSearchString = "";

        public event PropertyChangedEventHandler PropertyChanged;

        [Bindable(true)]
        public Int64 ID
        {
            get { return _lID; }
            set { this._lID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ID))); }
        }

        [Bindable(true)]
        public string DebtorNo
        {
            get { return _sDebtorNo; }
            set { _sDebtorNo = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(DebtorNo))); }
        }

        [Bindable(true)]
        public string DebtorName
        {
            get { return _sDebtorName; }
            set { _sDebtorName = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(DebtorName))); }
        }

        public string EmailAddress
        {
            // Reads through to the wrapped email object, so replacing Email changes what this
            // returns.
            get { return _typEmail.EmailAddress; }
            set { _typEmail.EmailAddress = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(EmailAddress))); }
        }

        [Bindable(true)]
        public string HomePhoneNo
        {
            get { return _sHomePhone; }
            set { _sHomePhone = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(HomePhoneNo))); }
        }

        [Bindable(true)]
        public string MobilePhoneNo
        {
            get { return _sMobilePhone; }
            set
            {
                // Strips every non-digit, so "0412 345-678" is stored as "0412345678". A null
                // value throws ArgumentNullException from Regex.Replace.
                _sMobilePhone = new Regex(@"\D").Replace(value, "");
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(MobilePhoneNo)));
            }
        }

        [Bindable(true)]
        public string AddressLine
        {
            get { return _typAddress.Address; }
            set { _typAddress.Address = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(AddressLine))); }
        }

        [Bindable(true)]
        public int CountryID
        {
            // Casts the wrapped address's CountryID to int for binding.
            get { return (int)_typAddress.CountryID; }
            set { _typAddress.CountryID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(CountryID))); }
        }

        [Bindable(true)]
        public string PostCode
        {
            get { return _typAddress.Postcode; }
            set { _typAddress.Postcode = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Postcode")); }
        }

        [Bindable(true)]
        public int StateID
        {
            get { return (int)_typAddress.StateID; }
            set { _typAddress.StateID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(StateID))); }
        }

        [Bindable(true)]
        public string Suburb
        {
            get { return _typAddress.Suburb; }
            set { _typAddress.Suburb = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Suburb))); }
        }

        [Bindable(true)]
        public string DebtorSearchString
        {
            get { return _sDebtorSearchString; }
            set { _sDebtorSearchString = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(DebtorSearchString))); }
        }

        [Bindable(true)]
        public string EmailSearchString
        {
            get { return _sEmailSearchString; }
            set { _sEmailSearchString = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(EmailSearchString))); }
        }

        [Bindable(true)]
        public string MobileSearchString
        {
            get { return _sMobileSearchString; }
            // Uses the same digit-only rule as MobilePhoneNo, so a search string typed with spaces
            // or dashes matches stored mobile numbers.
            set { _sMobileSearchString = new Regex(@"\D").Replace(value, ""); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(MobileSearchString))); }
        }

        /// <summary>
        /// These plain auto properties raise no PropertyChanged, so bound controls do not refresh
        /// when they change.
        /// </summary>
        public Int64 AltCustomerGroupID { get; set; }
        public Int64 CustomGroupID { get; set; }
        public Int64 DeliveryRunID { get; set; }
        public DateTime FixedPricingDate { get; set; }
        public Int64 ParentID { get; set; }
        public Int64 PostalAddressID { get; set; }
        public Int64 PricingCodeID { get; set; }

        public cls_Address Address
        {
            get { return _typAddress; }
            set
            {
                // Swaps the object first, then each assignment below writes the same value back
                // through its bindable setter. The writes change no data; they exist to raise a
                // change notification for every address field. Unlike Email and the phone setters,
                // a null value is not replaced with an empty object.
                _typAddress = value;
                this.AddressLine = value.Address;
                this.Suburb = value.Suburb;
                this.PostCode = value.Postcode;
                this.StateID = (int)value.StateID;
                this.CountryID = (int)value.CountryID;
            }
        }

        public cls_Email Email
        {
            get { return _typEmail; }
            set
            {
                // Null is replaced with a fresh empty email object, so EmailAddress always has an
                // object to read through.
                if (value == null) { _typEmail = new cls_Email(); }
                else { _typEmail = value; }
                // Re-assigning the address raises the EmailAddress notification for bound
                // controls.
                EmailAddress = _typEmail.EmailAddress;
            }
        }

        public cls_Telephone HomePhone
        {
            get { return _typHomePhone; }
            set
            {
                if (value == null) { _typHomePhone = new cls_Telephone(); }
                else { _typHomePhone = value; }
                // Copies the number into HomePhoneNo unchanged, with no digit stripping.
                HomePhoneNo = _typHomePhone.TelephoneNo;
            }
        }

        public Int64 HomePhoneTypeID
        {
            get { return _lHomePhoneTypeID; }
            set
            {
                // Zero is ignored and the previous type is kept. For example, setting 5 and then 0
                // leaves 5, so this setter cannot clear the type.
                if (value != 0) { _lHomePhoneTypeID = value; }
            }
        }

        public cls_Telephone MobilePhone
        {
            get { return _typMobilePhone; }
            set
            {
                if (value == null) { _typMobilePhone = new cls_Telephone(); }
                else { _typMobilePhone = value; }
                // Goes through MobilePhoneNo, so the stored string is digits only. The telephone
                // object itself keeps its original TelephoneNo.
                MobilePhoneNo = _typMobilePhone.TelephoneNo;
            }
        }

        public Int64 MobilePhoneTypeID
        {
            get { return _lMobilePhoneTypeID; }
            set
            {
                // The same rule as HomePhoneTypeID applies: a zero assignment leaves the current
                // value.
                if (value != 0) { _lMobilePhoneTypeID = value; }
            }
        }
    }
}
