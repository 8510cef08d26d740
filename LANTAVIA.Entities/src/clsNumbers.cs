/*
 * Static numeric helpers for decimal rounding and for currency formatting that uses the minimum
 * decimal places unless the value has digits beyond them.
 */
using System;

namespace LANTAVIA
{
    public static class clsNumbers
    {
        private static Exception _ex;
        private static string _errMsg;
        private static int _iDefNumDigits = 2;


        /// <summary>
        /// Math.Round on a decimal uses banker's rounding, so 2.345 to 2 digits gives 2.34 and
        /// 2.355 gives 2.36.
        /// </summary>
        public static decimal RoundNumber(decimal decValue, int iNumDigits)
        {
            return Math.Round(decValue, iNumDigits);
        }

        public static string FormatCurrency(decimal decValue, int iMinDecimalPlaces, int iMaxDecimalPlaces)
        {
            string strFormatCurrency = string.Empty;
            
            try
            {
                if (iMinDecimalPlaces < 0 && iMaxDecimalPlaces < 0)
                {
                    return decValue.ToString("C");
                }

                if (iMinDecimalPlaces >= iMaxDecimalPlaces)
                {
                    return decValue.ToString("C" + iMinDecimalPlaces);
                }

                // Scales by 10^min to test for digits past the minimum. With min 0 and max 2, 12.5
                // stays 12.5, which is not whole, so C2 is used. 12 is whole, so C0 is used.
                Decimal n = decValue * Convert.ToDecimal(Math.Pow(10, iMinDecimalPlaces)) ;

                if (n == decimal.Truncate(n))
                {
                    return decValue.ToString("C" + iMinDecimalPlaces);
                }
                else
                {
                    return decValue.ToString("C" + iMaxDecimalPlaces);
                }    
            }
            catch (Exception ex)
            {
                // On any exception the details go into _ex and _errMsg, and the caller gets an
                // empty string.
                _ex = ex;
                _errMsg = ex.ToString();
            }
            return strFormatCurrency;
        }
    }
}
