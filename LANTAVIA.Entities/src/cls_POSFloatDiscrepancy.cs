/*
 * Compares a declared amount with an actual amount for one tender type. Variance is recomputed as
 * declared minus actual whenever either side is set, so it stays current whichever is assigned
 * first.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_POSFloatDiscrepancy
    {
        //entity for POS End of Day
        public string TenderType
        {
            get;
            set;
        }
        public decimal Variance
        {
            get; set;
        }
        decimal _decActual = 0;
        public decimal Actual
        {
            get
            {
                return _decActual;
            }
            set
            {
                _decActual = value;
                // Example: declared 100 and actual 95 give a variance of 5, so a shortfall shows
                // as positive. A value assigned directly to Variance is overwritten by the next
                // set of either side.
                Variance = _decDeclared - _decActual;
            }
        }
        decimal _decDeclared = 0;
        public decimal Declared
        {
            get
            {
                return _decDeclared;
            }
            set
            {
                _decDeclared = value;
                Variance = _decDeclared - _decActual;
            }
        }
    }
}
