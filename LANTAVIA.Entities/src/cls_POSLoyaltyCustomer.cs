/*
 * Loyalty-customer record for data binding, where each flat setter raises PropertyChanged so bound
 * controls refresh. Address and email fields read and write through nested cls_Address and
 * cls_Email objects, while phone numbers are cached in separate strings. Assigning Address, Email,
 * HomePhone, MobilePhone or Telephones copies values into the flat properties, which raises a
 * notification for each field. Telephones picks the home and mobile numbers by comparing type IDs
 * with HomePhoneTypeID and MobilePhoneTypeID, so those IDs must be set before the list is
 * assigned.
 */
using System.ComponentModel;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_POSLoyaltyCustomer : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        private string _sCode = "";

        [Bindable(true)]
        public long ID
        {
            get { return _lID; }
            set 
            { 
                _lID = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ID"));
            }
        }

        [Bindable(true)]
        public string Code
        {
            get { return _sCode; }
            set 
            { 
                _sCode = value; 
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Code"));
            }
        }

        [Bindable(true)]
        public long Points
        {
            get { return _lPoints; }
            set 
            { 
                _lPoints = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Points"));
            }
        }

        [Bindable(true)]
        public long RegistrationID
        {
            get { return _lRegistrationID; }
            set 
            { 
                _lRegistrationID = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("RegistrationID"));
            }
        }

        [Bindable(true)]
        public string Barcode
        {
            get { return _sBarcode; }
            set 
            { 
                _sBarcode = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Barcode"));
            }
        }

        [Bindable(true)]
        public string FirstName
        {
            get { return _sFirstName; }
            set 
            { 
                _sFirstName = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FirstName"));
            }
        }

        /// <summary>
        /// Computed on every read from first name and surname joined by one space; with both empty
        /// it returns a single space. It raises no notification of its own.
        /// </summary>
        [Bindable(true)]
        public string FullName => $"{_sFirstName} {_sSurname}";

        /// <summary>
        /// Reads and writes the nested address object directly, so it reflects whatever object
        /// Address currently holds.
        /// </summary>
        [Bindable(true)]
        public string AddressLine
        {
            get { return _typAddress.Address; }
            set
            {
                _typAddress.Address = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("AddressLine"));
            }
        }

        /// <summary>
        /// Reads the address's country ID through an int cast, and the setter stores the int back
        /// into the address.
        /// </summary>
        [Bindable(true)]
        public int CountryID
        {
            get { return (int)_typAddress.CountryID; }
            set
            {
                _typAddress.CountryID = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CountryID"));
            }
        }

        [Bindable(true)]
        public string PostCode
        {
            get { return _typAddress.Postcode; }
            set
            {
                _typAddress.Postcode = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Postcode"));
            }
        }

        [Bindable(true)]
        public int StateID
        {
            get { return (int)_typAddress.StateID; }
            set
            {
                _typAddress.StateID = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("StateID"));
            }
        }

        [Bindable(true)]
        public string Suburb
        {
            get { return _typAddress.Suburb; }
            set
            {
                _typAddress.Suburb = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Suburb"));
            }
        }

        [Bindable(true)]
        public string Notes
        {
            get { return _sNotes; }
            set 
            { 
                _sNotes = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Notes"));
            }
        }

        [Bindable(true)]
        public string Surname
        {
            get { return _sSurname; }
            set 
            { 
                _sSurname = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Surname"));
            }
        }

        [Bindable(true)]
        public string EMailAddress
        {
            get { return _typEmail.EmailAddress; }
            set
            {
                _typEmail.EmailAddress = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("EmailAddress"));
            }
        }

        /// <summary>
        /// Stored only as a string here; setting it does not change the TelephoneNo of the
        /// HomePhone object.
        /// </summary>
        [Bindable(true)]
        public string HomePhoneNo
        {
            get { return _sHomePhone; }
            set 
            { 
                _sHomePhone = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("HomePhoneNo"));
            }
        }

        [Bindable(true)]
        public string MobilePhoneNo
        {
            get { return _sMobilePhone; }
            set 
            { 
                _sMobilePhone = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("MobilePhoneNo"));
            }
        }

        [Bindable(true)]
        public YesNoType TaxExempt
        {
            get { return _ynTaxExempt; }
            set 
            { 
                _ynTaxExempt = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TaxExempt"));
            }
        }

        [Bindable(true)]
        public YesNoType Business
        {
            get { return _ynBusiness; }
            set 
            { 
                _ynBusiness = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Business"));
            }
        }

        /// <summary>
        /// Expects a non-null address, because value is dereferenced right after it is stored. Each
        /// flat setter writes the same value back into the object just stored; the effect is a
        /// PropertyChanged for every bound address field.
        /// </summary>
        public cls_Address Address
        {
            get { return _typAddress;} 
            set 
            { 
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
                // A null email is replaced with a new empty cls_Email, so the Email getter and
                // EMailAddress never hit null.
                if (value == null)
                {
                    _typEmail = new();
                }
                else
                {
                    _typEmail = value;
                }
                // Copies the address back through the flat setter, so bindings on the email field
                // are notified.
                EMailAddress = _typEmail.EmailAddress;
            }
        }
        public cls_Telephone HomePhone
        {
            get { return _typHomePhone; }
            set
            {
                // Same null rule as Email: a null phone becomes an empty cls_Telephone before its
                // number is copied into HomePhoneNo.
                if (value == null)
                {
                    _typHomePhone = new();
                }
                else
                {
                    _typHomePhone = value;
                }
                HomePhoneNo = _typHomePhone.TelephoneNo;
            }
        }
        public cls_Telephone MobilePhone
        {
            get { return _typMobilePhone; }
            set
            {
                if (value == null)
                {
                    _typMobilePhone = new();
                }
                else
                {
                    _typMobilePhone = value;
                }
                MobilePhoneNo = _typMobilePhone.TelephoneNo;
            }
        }
        public List<cls_Telephone> Telephones
        {
            get { return _lstTelephones; }
            set 
            {
                // Keeps the caller's list reference itself and expects it to be non-null, since it
                // is enumerated straight away.
                _lstTelephones = value;
                // Both phones are reset first, so a list with no home or mobile entry leaves that
                // phone empty rather than keeping an earlier one.
                _typHomePhone = new();
                _typMobilePhone = new();
                // When several entries share a type, the last one in the list wins. Both type IDs
                // start at zero, so before they are set, an entry with type 0 matches home first
                // and never reaches the mobile check.
                foreach (cls_Telephone x in value)
                {
                    if (x.TelephoneTypeID == HomePhoneTypeID)
                    {
                        _typHomePhone = x;
                    }
                    else if (x.TelephoneTypeID == MobilePhoneTypeID)
                    {
                        _typMobilePhone = x;
                    }
                }
                // Flat numbers are refreshed after the scan, so each assignment of the list raises
                // one notification for each of the two phones.
                HomePhoneNo = _typHomePhone.TelephoneNo;
                MobilePhoneNo = _typMobilePhone.TelephoneNo;
            }
        }

        public long HomePhoneTypeID
        {
            get { return _lHomePhoneTypeID; }
            set
            {
                // Zero is ignored, so once a non-zero type ID is set it cannot be cleared back to
                // zero.
                if (value == 0) { return; }
                _lHomePhoneTypeID = value;
            }
        }

        public long MobilePhoneTypeID
        {
            get { return _lMobilePhoneTypeID; }
            set
            {
                if (value == 0) { return; }
                _lMobilePhoneTypeID = value;
            }
        }

        private long _lID;
        private long _lRegistrationID;
        private long _lPoints;
        private string _sFirstName = "";
        private string _sSurname = "";
        private string _sBarcode = "";
        private string _sNotes = "";
        private YesNoType _ynTaxExempt;
        private YesNoType _ynBusiness;
        private string _sHomePhone = "";
        private string _sMobilePhone = "";
        /// <summary>
        /// Nested objects start as empty instances, so the address and email getters can
        /// dereference them before anything is assigned.
        /// </summary>
        private cls_Address _typAddress = new();
        private cls_Email _typEmail = new();
        private List<cls_Telephone> _lstTelephones = new();
        private cls_Telephone _typHomePhone = new();
        private cls_Telephone _typMobilePhone = new();
        private long _lHomePhoneTypeID;
        private long _lMobilePhoneTypeID;

    }
}
