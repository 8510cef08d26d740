/*
 * Describes one till transaction: tender type, category, amount, tax code and rate, plus the
 * employee, user and till it belongs to. TaxAmount is never stored. It is worked out on each read
 * by extracting tax from a tax-inclusive Amount with TaxRate taken as a percentage.
 */
namespace LANTAVIA.Entities
{
    using LANTAVIA.Enums;
    using System;
    using System.ComponentModel;

    public class cls_POSTillTransaction : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        public long EmployeeID { get; set; }
        public EnumPOSPaymentType TenderType { get; set;}
        public long TillID { get; set; }

        [Bindable(true)]
        public double Amount { get { return _dblAmount; } set { _dblAmount = value; TaxAmount = _dblAmount * _dblTaxRate; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Amount")); } }
        [Bindable(true)]
        public long CategoryID { get { return _lCategoryID; } set { _lCategoryID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CategoryID")); } }
        [Bindable(true)]
        public double TaxAmount {
            // Removes tax from a tax-inclusive amount, then rounds to two places. With Amount 110
            // and TaxRate 10, the result is 110 - 110/1.1 = 10.
            get { return Math.Round(_dblAmount - (_dblAmount / (1 + (_dblTaxRate / 100))), 2); }
            set { PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TaxAmount")); } }
        [Bindable(true)]
        public long TaxID { get { return _lTaxID; } set { _lTaxID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TaxID")); } }
        public eTillTransactionType TransactionType { get; set; }
        public long UserID { get; set; }
        public string Category { get; set; }
        public double TaxRate { get { return _dblTaxRate; } set { _dblTaxRate = value; TaxAmount = _dblAmount * _dblTaxRate; } }
        /// <summary>
        /// Returns the current time on every read rather than a stored transaction time.
        /// </summary>
        public DateTime TxnDateTime { get { return System.DateTime.Now; } }
        private double _dblAmount;
        private long _lCategoryID;
        private long _lTaxID;
        private double _dblTaxRate;
    }
}
