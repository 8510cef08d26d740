/*
 * Holds a payout's tax value, total value and notes as bindable properties, each raising
 * PropertyChanged under its own name when set, along with the till transactions that belong to the
 * payout. The two decimal getters hand back the stored value rounded to two decimal places.
 */
namespace LANTAVIA.Entities
{
    using System.Collections.Generic;
    using System.ComponentModel;

    public class cls_POSPayout:System.ComponentModel.INotifyPropertyChanged
    {
        public event System.ComponentModel.PropertyChangedEventHandler? PropertyChanged;

        #region Properties
        public long _lID = 0;
        private decimal _decTaxValue;
        private string _sNotes;
        private decimal _decTotalValue;

        [Bindable(true)]
        public decimal TaxValue
        { get
            {
                // Formatting with "#,##0.00" rounds to two places and adds group separators.
                // TryParse uses the current culture with the default number style, which accepts
                // those separators. For example, 1234.567 becomes "1,234.57" and reads back as
                // 1234.57. If parsing fails, decReturn stays 0.
                decimal.TryParse(_decTaxValue.ToString("#,##0.00"), out decimal decReturn);
                return decReturn;
            }
            set
            {
                _decTaxValue = value;
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TaxValue)));
            }
        }

        [Bindable(true)]
        public decimal TotalValue
        {
            get
            {
                decimal.TryParse(_decTotalValue.ToString("#,##0.00"), out decimal decReturn);
                return decReturn;
            }
            set
            {
                _decTotalValue = value;
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(TotalValue)));
            }
        }

        [Bindable(true)]
        public string Notes
        {
            get
            {
                return _sNotes;
            }
            set
            {
                _sNotes = value;
                this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Notes)));
            }
        }

        public List<cls_POSTillTransaction> Transactions { get; set; } = new List<cls_POSTillTransaction>();
        #endregion
    }
}
