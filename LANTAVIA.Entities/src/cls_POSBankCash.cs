/*
 * Holds one row of a bank-cash grid with a unit value, a bank quantity and a bank value. The two
 * money amounts are stored as decimals but bound as strings, formatted as currency with two
 * decimals on read and parsed with the current culture on write. Nothing here derives the bank
 * value from quantity and unit value.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace LANTAVIA.Entities
{
    public class cls_POSBankCash { 
        //the Repeater ( main grid of this screen ), requires that the ID be called 'lID' in the programs, otherwise the FindControl fails !
        public Int64 _lID = 0;
        decimal _decUnitValue = 0;
        [Bindable(true)]
        public string UnitValue
        {
            get
            {
                return clsNumbers.FormatCurrency(_decUnitValue, 2, 2);
            }
            set
            {
                // On a parse failure TryParse writes zero into the field, so unreadable text
                // silently clears the value rather than keeping the old one.
                decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decUnitValue);
            }
        }
        Int64 _lBankQuantity = 0;
        [Bindable(true)]
        public Int64 BankQty
        {
            get
            {
                return _lBankQuantity;
            }
            set
            {
                _lBankQuantity = value;
            }
        }
        private decimal _decBankValue = 0;
        [Bindable(true)]
        public string BankValue
        {
            get
            {
                return clsNumbers.FormatCurrency(_decBankValue, 2, 2);
            }
            set
            {
                decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decBankValue);
            }
        }
    }
}
