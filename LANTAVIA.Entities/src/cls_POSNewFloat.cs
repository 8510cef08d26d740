/*
 * Holds one row of the new change float grid with a unit value, a quantity and a float value.
 * Setting the quantity or the unit value recomputes the float value as quantity times unit value.
 * The result goes through the NewFloatValue string setter, so the decimal is turned into text and
 * parsed back with the current culture.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace LANTAVIA.Entities
{
    public class cls_POSNewFloat
    {
        //entity for the New Change Float screen.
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
                decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decUnitValue);
                // Example: quantity 20 and unit value 0.50 store a float value of 10.00. A value
                // set directly on NewFloatValue is replaced by the next change to either input.
                NewFloatValue = (NewFloatQty * _decUnitValue).ToString();
            }
        }
        decimal _decNewFloatValue = 0;
        long _lQuantity = 0;

        [Bindable(true)]
        public long NewFloatQty
        {
            get
            {
                return _lQuantity;
            }
            set
            {
                _lQuantity = value;
                NewFloatValue = (_lQuantity * _decUnitValue).ToString();
            }
        }
        [Bindable(true)]
        public string NewFloatValue
        {
            get
            {
                return clsNumbers.FormatCurrency(_decNewFloatValue, 2, 2);
            }
            set
            {
                decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decNewFloatValue);
            }
        }
    }
}
