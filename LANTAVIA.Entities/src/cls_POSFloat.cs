using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Float count row. TotalValue is recalculated whenever Quantity or UnitValue is set.
    /// </summary>
    public class cls_POSFloat
    {
        //entity for POS End of Day

        //the Repeater ( main grid of this screen ), requires that the ID be called 'lID' in the programs, otherwise the FindControl fails !
        public Int64 _lID = 0;
        Int64 _lQuantity = 0;
        decimal _decTotalValue = 0;
        decimal _decUnitValue = 0;
        public decimal TotalValue
        {
            // TotalValue has a public setter, so a value set here stays only until Quantity or
            // UnitValue changes next.
            get;
            set;
        }
        public decimal UnitValue
        {
            get
            {
                return _decUnitValue;
            }
            set
            {
                _decUnitValue = value;
                // Both setters recompute the total, so the order of setting does not matter; e.g.
                // 12 × 0.50 gives 6.00.
                TotalValue = _lQuantity * _decUnitValue;
            }
        }
        public Int64 Quantity
        {
            get
            {
                return _lQuantity;
            }
            set
            {
                _lQuantity = value;
                TotalValue = _lQuantity * _decUnitValue;
            }
        }
        public string UnitValueString
        {
            get
            {
                return clsNumbers.FormatCurrency(_decUnitValue, 2, 2);
            } 
        }
        public string TotalValueString
        {
            get
            {
                // This is calculated fresh rather than read from TotalValue, so it ignores any
                // value set directly on TotalValue.
                return clsNumbers.FormatCurrency(_lQuantity * _decUnitValue, 2, 2);
            }
        }
    }
}
