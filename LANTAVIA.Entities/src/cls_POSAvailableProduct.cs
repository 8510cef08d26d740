/*
 * Holds a product's stock quantities twice: once in the stock-on-hand unit, and once divided by a
 * unit-of-measure conversion factor. Each SOH setter stores its value and also derives the
 * matching converted quantity by dividing by UOMConvQty. UOMConvQty starts at zero, so it must be
 * set before any SOH setter runs, or the decimal division throws DivideByZeroException. The
 * converted properties can also be set on their own, which leaves the SOH values unchanged.
 */
namespace LANTAVIA.Entities
{
    public class cls_POSAvailableProduct
    {
        /// <summary>
        /// Quantities in the stock-on-hand unit, exactly as passed to the SOH setters.
        /// </summary>
        private decimal _decSOHCommittedQty;
        private decimal _decSOHOnOrderQty;
        private decimal _decSOHQty;
        private decimal _decSOHStocktakeQty;
        private decimal _decSOHAvailable;

        /// <summary>
        /// The same quantities in the converted unit, filled either by the matching SOH setter or
        /// by direct assignment.
        /// </summary>
        private decimal _decCommittedQty;
        private decimal _decOnOrderQty;
        private decimal _decQty;
        private decimal _decStocktakeQty;
        private decimal _decAvailable;
        public string DefaultBin
        {
            get { return _sDefaultBin; }
            set { _sDefaultBin = value; }
        }

        /// <summary>
        /// Divisor for every SOH-to-converted calculation; changing it later does not recompute
        /// quantities already derived.
        /// </summary>
        public decimal UOMConvQty
        {
            get { return _decUOMConvQty; }
            set { _decUOMConvQty = value; }
        }

        public decimal SOHCommittedQty
        {
            get { return _decSOHCommittedQty; }
            set 
            { 
                _decSOHCommittedQty = value; 
                // For example, with UOMConvQty 12, setting SOHCommittedQty to 24 makes
                // CommittedQty 2; with UOMConvQty 0 this line throws.
                _decCommittedQty = value / _decUOMConvQty;
            }
        }

        public decimal SOHQty
        {
            get { return _decSOHQty; }
            set 
            { 
                _decSOHQty = value; 
                _decQty = value / _decUOMConvQty;
            }
        }

        public decimal SOHOnOrderQty
        {
            get { return _decSOHOnOrderQty; }
            set 
            { 
                _decSOHOnOrderQty = value; 
                _decOnOrderQty = value / _decUOMConvQty;
            }
        }

        public decimal SOHStocktakeQty
        {
            get { return _decSOHStocktakeQty; }
            set 
            { 
                _decSOHStocktakeQty = value; 
                _decStocktakeQty = value / _decUOMConvQty;
            }
        }

        public decimal SOHAvailable
        {
            get { return _decSOHAvailable; }
            set 
            { 
                _decSOHAvailable = value; 
                _decAvailable = value / _decUOMConvQty;
            }
        }

        public decimal CommittedQty
        {
            get { return _decCommittedQty; }
            set { _decCommittedQty = value; }
        }

        public decimal Qty
        {
            get { return _decQty; }
            set { _decQty = value; }
        }

        public decimal OnOrderQty
        {
            get { return _decOnOrderQty; }
            set { _decOnOrderQty = value; }
        }

        public decimal StocktakeQty
        {
            get { return _decStocktakeQty; }
            set { _decStocktakeQty = value; }
        }

        public decimal Available
        {
            get { return _decAvailable; }
            set { _decAvailable = value; }
        }

        /// <summary>
        /// Starts as null despite the non-nullable type, so DefaultBin returns null until it is
        /// assigned.
        /// </summary>
        private string _sDefaultBin = null!;
        private decimal _decUOMConvQty;
    }
}
