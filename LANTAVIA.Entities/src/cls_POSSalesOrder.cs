/*
 * Holds one point-of-sale order as a data-binding source: most settable properties raise
 * PropertyChanged, and the currency-string properties format the numeric fields for display and
 * parse typed text back into them. Setting TotalAmount precomputes a set of quick-cash tender
 * suggestions. Setting TotalAmount, the tender values, the layby refund, the credit-note flag or
 * RefundLayby calls UpdateTenderAmounts. That method derives the layby refund, cash rounding,
 * fully-paid flag, outstanding amount and change, then raises notifications for the display
 * properties that depend on them. Order lines, payments and several groups of integration status
 * strings and flags are carried as plain state.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Threading;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities {
    /// <summary>
    /// Nothing here locks, and PropertyChanged handlers run synchronously inside each setter on
    /// whichever thread assigns the property.
    /// </summary>
    public class cls_POSSalesOrder : INotifyPropertyChanged {
        private long _lID;
        private DateTime _dteOrderDate;
        private long _lCreditReasonID;
        /// <summary>
        /// Running amount tendered that UpdateTenderAmounts compares against the order total;
        /// TenderTotalString's setter also writes it directly through TryParse.
        /// </summary>
        private decimal _decTenderTotal;
        private decimal _decTenderAmount;
        /// <summary>
        /// UpdateTenderAmounts overwrites this on every call: it becomes the tender total less
        /// LaybyWithheldPercentage of it for a layby, and zero otherwise.
        /// </summary>
        private decimal _decLaybyRefundAmount;
        /// <summary>
        /// This field and the next are written only through the write-only LaybyMinPaymentAmount
        /// and LaybyMinPaymentPercentage properties and read only by LaybyMinPayment.
        /// </summary>
        private decimal _decLaybyMinPaymentAmount;
        private decimal _decLaybyMinPaymentPercentage;
        /// <summary>
        /// Order total kept as a double; the display getters convert it to decimal, and
        /// UpdateTenderAmounts receives it by value.
        /// </summary>
        private double _dblTotalAmount;
        private double _dblDiscountAmount;
        private double _dblDiscPercentage;
        /// <summary>
        /// The quick-cash fields are filled together by the TotalAmount setter; the AndCoins
        /// variants add back the cents of the rounded total.
        /// </summary>
        private decimal _decFastCashExact;
        private decimal _decFastCashNext5;
        private decimal _decFastCashNext10;
        private decimal _decFastCashNext20;
        private decimal _decFastCashNext50;
        private decimal _decFastCashNext5AndCoins;
        private decimal _decFastCashNext10AndCoins;
        private decimal _decFastCashNext20AndCoins;
        private decimal _decFastCashNext50AndCoins;
        private long _lInvoiceID;
        private long _lProFormaInvoiceID;
        private string _sInvoiceNo;
        private bool _bFullyPaid;
        private bool _bIsLayby;
        private bool _bIsCreditNote;
        private bool _bIsSaved;
        private bool _bRefundLayby;
        private bool _bTyroOutstandingQuestion;
        private bool _bGivexIsError;
        private string _sOrderNo = "";
        private string _sNotes = "";
        private string _sTyroError = "";
        private string _sTyroMessage = "";
        private string _sTyroResult = "";
        /// <summary>
        /// Reads as true until something assigns false, and the same holds for the flag on the next
        /// line.
        /// </summary>
        private bool _bTyroIdle = true;
        private bool _bCanCancelVoidSale = true;
        private string _sGivexCardNo = "";
        private string _sGivexError = "";
        private string _sGivexMessage = "";
        private string _sGivexProgress = "";

        public event PropertyChangedEventHandler PropertyChanged;

        [Bindable(true)]
        public long ID { get => _lID;
            set { _lID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ID")); } }

        [Bindable(true)]
        public long CreditReasonID { get => _lCreditReasonID;
            set { _lCreditReasonID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CreditReasonID")); } }

        [Bindable(true)]
        public long InvoiceID { get => _lInvoiceID;
            set { _lInvoiceID = value;
                // Only a non-zero ID sets IsInvoiced; assigning zero later leaves IsInvoiced
                // unchanged.
                if (_lInvoiceID != 0) { IsInvoiced = true; }
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("InvoiceID")); } }

        [Bindable(true)]
        public DateTime OrderDate {
            get { return _dteOrderDate; }
            set {
                _dteOrderDate = value;
                // A default DateTime falls in year 1, so an unset date displays as an empty string
                // instead of a formatted minimum date. The year is read through the current
                // culture's calendar.
                if (Thread.CurrentThread.CurrentCulture.Calendar.GetYear(_dteOrderDate) == 1) {
                    OrderDateString = "";
                } else { 
                    OrderDateString = _dteOrderDate.ToShortDateString();
                }
                // OrderDateString is an auto-property that raises nothing by itself, so both names
                // are raised here.
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("OrderDate"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("OrderDateString"));
            }
        }

        [Bindable(true)]
        public string OrderDateString { get; set; } = "";

        [Bindable(true)]
        public string InvoiceNo {
            get => _sInvoiceNo;
            set { _sInvoiceNo = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("InvoiceNo")); } }

        [Bindable(true)]
        public long ProFormaInvoiceID {
            get => _lProFormaInvoiceID;
            set { _lProFormaInvoiceID = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ProFormaInvoiceID")); } }

        [Bindable(true)]
        public string OrderNo {
            get => _sOrderNo;
            set { _sOrderNo = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("OrderNo")); } }

        [Bindable(true)]
        public string SubTotalString {
            // Formats the SubTotal double as decimal with two decimal places. The setter strips
            // "$" and "," and applies Val, which reads only the leading number and yields 0 when
            // there is none, so "$1,234.50" becomes 1234.5.
            get => LANTAVIA.clsNumbers.FormatCurrency(System.Convert.ToDecimal(SubTotal), 2, 2);
            set { SubTotal = Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", "")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("SubTotalString")); }
        }

        [Bindable(true)]
        public string TaxString {
            get => LANTAVIA.clsNumbers.FormatCurrency(System.Convert.ToDecimal(Tax), 2, 2);
            set { Tax = Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", "")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TaxString")); }
        }

        [Bindable(true)]
        public string TotalAmountString {
            // The setter goes through TotalAmount rather than the field, so typing a total also
            // recomputes the quick-cash suggestions and the tender state.
            get => LANTAVIA.clsNumbers.FormatCurrency(System.Convert.ToDecimal(_dblTotalAmount), 2, 2);
            set { TotalAmount = Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", "")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TotalAmountString")); }
        }

        [Bindable(true)]
        public string TenderAmountString {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decTenderAmount, 2, 2);
            // Routed through TenderAmount, so each assignment triggers a recalculation that adds
            // this amount to the current tender total.
            set { TenderAmount = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TenderAmountString")); }
        }

        [Bindable(true)]
        public string RoundingAmountString {
            // Displays TotalExtraCharges, which UpdateTenderAmounts sets to the cash rounding
            // adjustment when IsCash is true.
            get => LANTAVIA.clsNumbers.FormatCurrency(System.Convert.ToDecimal(TotalExtraCharges), 2, 2);
            set { TotalExtraCharges = Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", "")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("RoundingAmountString")); }
        }

        [Bindable(true)]
        public string TenderTotalString {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decTenderTotal, 2, 2);
            // TryParse writes straight into the field, so unparsable text stores 0 before the
            // recalculation runs; the current culture's currency symbol and group separators are
            // accepted.
            set { decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decTenderTotal); UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote); }
        }

        [Bindable(true)]
        public string LaybyMinPaymentString => $"(The amount shown {LaybyMinPayment} is the minimum acceptable)."; 

        [Bindable(true)]
        public string LaybyRefundAmountString {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decLaybyRefundAmount, 2, 2);
            // The same TryParse rule applies here: text that fails to parse leaves the refund
            // field at 0 before the recalculation.
            set { decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decLaybyRefundAmount); UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote); }
        }

        [Bindable(true)]
        public string ChangeString {
            get => LANTAVIA.clsNumbers.FormatCurrency(Change, 2, 2);
            // Unparsable text sets Change to 0, because the out variable is zero when TryParse
            // fails.
            set {decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out decimal dec);  Change = dec; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ChangeString")); }
        }

        [Bindable(true)]
        public bool FullyPaid {
            get => _bFullyPaid;
            set { _bFullyPaid = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FullyPaid")); }
        }

        [Bindable(true)]
        public bool IsLayby {
            get => _bIsLayby;
            set {
                _bIsLayby = value;
                // IsNotLayby is kept as the inverse only through this setter; assigning IsNotLayby
                // directly does not change IsLayby.
                IsNotLayby = !value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsLayby"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("IsNotLayby"));
            }
        }

        [Bindable(true)]
        public bool IsNotLayby { get; set; } = false;

        [Bindable(true)]
        public bool RefundLayby {
            get => _bRefundLayby;
            // Recalculates the tender state and refreshes its notifications whenever the flag
            // changes.
            set { _bRefundLayby = value; UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("RefundLayby")); }
        }

        [Bindable(true)]
        public string OutstandingAmountString {
            get => LANTAVIA.clsNumbers.FormatCurrency(OutstandingAmount, 2, 2);
            // Text that fails to parse stores an outstanding amount of 0.
            set { decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out decimal dec); OutstandingAmount = dec; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("OutstandingAmount")); }
        }

        [Bindable(true)]
        public string Notes { get => _sNotes; set { _sNotes = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Notes")); } }

        [Bindable(true)]
        public string TyroError { get => _sTyroError; set { _sTyroError = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroError")); } }
        [Bindable(true)]
        public bool TyroOutstandingQuestion {
            get => _bTyroOutstandingQuestion;
            // TyroNoOutstandingQuestion is computed as the negation of this field and has no
            // setter, so it is raised here as well.
            set { _bTyroOutstandingQuestion = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroOutstandingQuestion")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroNoOutstandingQuestion")); } }

        [Bindable(true)]
        public bool TyroIdle { get => _bTyroIdle; set { _bTyroIdle = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroIdle")); } }

        [Bindable(true)]
        public bool TyroNoOutstandingQuestion { get { return !_bTyroOutstandingQuestion; } }

        [Bindable(true)]
        public string TyroMessage { get => _sTyroMessage; set { _sTyroMessage = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroMessage")); } }

        [Bindable(true)]
        public string TyroResult {
            get => _sTyroResult;
            // TyroResponseReceived is true whenever this string is non-empty, so both names are
            // raised together.
            set { _sTyroResult = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroResult")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TyroResponseReceived")); }
        }

        [Bindable(true)]
        public bool TyroResponseReceived { get => !string.IsNullOrEmpty(_sTyroResult); }

        [Bindable(true)]
        public string GivexCardNo { get => _sGivexCardNo; set { _sGivexCardNo = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("GivexCardNo")); } }

        [Bindable(true)]
        public string GivexError { get => _sGivexError; set {
                _sGivexError = value;
                // The error flag follows the text: null or empty text clears it, and any other
                // text sets it.
                if (string.IsNullOrEmpty(_sGivexError)) { _bGivexIsError = false; } else { _bGivexIsError = true; }
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("GivexError"));
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("GivexIsError"));
            } }

        [Bindable(true)]
        public string GivexMessage { get => _sGivexMessage; set { _sGivexMessage = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("GivexMessage")); } }

        [Bindable(true)]
        public string GivexProgress { get => _sGivexProgress; set { _sGivexProgress = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("GivexProgress")); } }

        [Bindable(true)]
        public bool GivexIsError {
            get => _bGivexIsError;
            // Assigning the flag directly can leave it out of step with GivexError until the error
            // text is next set.
            set { _bGivexIsError = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("GivexIsError")); }
        }

        [Bindable(true)]
        public string FastCashExact {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashExact, 2, 2);
            // The quick-cash setters parse with the same strip-and-Val rule as the other currency
            // strings; the TotalAmount setter overwrites all of them.
            set { _decFastCashExact = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashExact")); }
        }

        [Bindable(true)]
        public string FastCashNext5 {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext5, 2, 2);
            set { _decFastCashNext5 = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext5")); }
        }

        [Bindable(true)]
        public string FastCashNext10 {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext10, 2, 2);
            set { _decFastCashNext10 = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext10")); }
        }

        [Bindable(true)]
        public string FastCashNext20 {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext20, 2, 2);
            set { _decFastCashNext20 = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext20")); }
        }

        [Bindable(true)]
        public string FastCashNext50 {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext50, 2, 2);
            set { _decFastCashNext50 = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext50")); }
        }

        [Bindable(true)]
        public string FastCashNext5AndCoins {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext5AndCoins, 2, 2);
            set { _decFastCashNext5AndCoins = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext5AndCoins")); }
        }

        [Bindable(true)]
        public string FastCashNext10AndCoins {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext10AndCoins, 2, 2);
            set { _decFastCashNext10AndCoins = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext10AndCoins")); }
        }

        [Bindable(true)]
        public string FastCashNext20AndCoins {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext20AndCoins, 2, 2);
            set { _decFastCashNext20AndCoins = Convert.ToDecimal(Microsoft.VisualBasic.Conversion.Val(value.Replace("$", "").Replace(",", ""))); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext20AndCoins")); }
        }

        [Bindable(true)]
        public string FastCashNext50AndCoins {
            get => LANTAVIA.clsNumbers.FormatCurrency(_decFastCashNext50AndCoins, 2, 2);
            // Unlike the other quick-cash setters, this one parses with the current culture's
            // currency rules, and a failed parse stores 0.
            set { decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decFastCashNext50AndCoins); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FastCashNext50AndCoins")); }
        }

        [Bindable(true)]
        public bool CanCancelVoidSale {
            get => _bCanCancelVoidSale;
            set { _bCanCancelVoidSale = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("CanCancelVoidSale")); }
        }

        [Bindable(true)]
        public double DiscPercentage {
            get => _dblDiscPercentage;
            set { _dblDiscPercentage = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscPercentage")); }
        }

        [Bindable(true)]
        public double DiscountAmount {
            get => _dblDiscountAmount;
            set { _dblDiscountAmount = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("DiscountAmount")); }
        }

        public bool ValidSalesOrder { get; set; }
        public long DestinationAreaID { get; set; }
        public long WarehouseID { get; set; }
        public long PromotionProductID { get; set; }
        public bool UsePromotionPricing { get; set; } = false;
        public bool IsDespatched { get; set; } = false;

        /// <summary>
        /// Also set to true by the InvoiceID setter when it receives a non-zero ID.
        /// </summary>
        public bool IsInvoiced { get; set; } = false;
        public cls_FMS_CashReceiptsHeader DepositDetails { get; set; }
        public cls_DailySales DailySales { get; set; }

        public decimal LaybyWithheldAmount { get; set; }
        public decimal LaybyWithheldPercentage { get; set; }
        public long CustomerID { get; set; }
        public long EmployeeID { get; set; }
        public long LoyaltyCustomerID { get; set; }
        public long OperationalStatusID { get; set; }
        public long VoucherID { get; set; }
        public double SubTotal { get; set; }
        public double Tax { get; set; }
        public decimal Change { get; set; }
        public decimal OutstandingAmount { get; set; }
        public double TotalExtraCharges { get; set; }
        public bool IsCash { get; set; }
        public long _OrigOperationalStatusID { get; set; }

        public List<cls_SalesOrderLine> SalesOrderLineList { get; set; } = [];

        public bool IsSaved {
            get => _bIsSaved;
            set {
                _bIsSaved = value;
                // Saving marks the order valid, but clearing IsSaved leaves ValidSalesOrder as it
                // was.
                if (_bIsSaved) { ValidSalesOrder = true; }
            } }

        public cls_SalesOrderLine[] SalesOrderLines { 
            // Each get returns a new array, and the setter builds a new list from the array it is
            // given, so later edits to either array do not reach SalesOrderLineList.
            get => SalesOrderLineList.ToArray();
            set => SalesOrderLineList = [.. value];    
        }

        public List<cls_POSOrderPayment> Payments { get; set; } = [];
        public List<cls_POSOrderPaymentSummary> PaymentSummary { get; set; } = [];

        public string TyroCardNo { get; set; } = "";
        public string TyroReceipt { get; set; } = "";

        public object Tyro { get; set; } = new();

        public string LaybyMinPayment {
            get {
                // Takes the larger of the fixed minimum and the percentage multiplied straight
                // into the total. For example, an amount of 20, a percentage of 0.1 and a total of
                // 150 give max(20, 15) = 20.
                return LANTAVIA.clsNumbers.FormatCurrency(Math.Max(_decLaybyMinPaymentAmount, _decLaybyMinPaymentPercentage * (decimal)_dblTotalAmount), 2, 2);
            } }
        public decimal LaybyMinPaymentAmount {
            // Both setters are write-only and raise the formatted minimum and its sentence,
            // because each of those is computed from these fields.
            set { _decLaybyMinPaymentAmount = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyMinPayment")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyMinPaymentString")); }
        }
        public decimal LaybyMinPaymentPercentage {
            set { _decLaybyMinPaymentPercentage = value; PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyMinPayment")); PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyMinPaymentString")); }

        }

        public YesNoType IsCreditNote {
            get {
                // Maps the internal bool onto YesNoType, with Yes for true and No for false.
                if (_bIsCreditNote) { return YesNoType.Yes; } else { return YesNoType.No; };
            }
            // Only YesNoType.Yes counts as a credit note; the change then reruns the tender
            // calculation, whose credit-note branch depends on this flag.
            set { _bIsCreditNote = value == YesNoType.Yes ? true : false; UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote); } }

        public YesNoType IsLaybyOrder {
            get {
                if (IsLayby) { return YesNoType.Yes; } else { return YesNoType.No; };
            }
            // Goes through IsLayby, so IsNotLayby and both notifications stay in step; the tender
            // amounts are not recalculated here.
            set { IsLayby = value == YesNoType.Yes ? true : false; } }

        public double TotalAmount {
            get {
                return _dblTotalAmount;
            }
            set { _dblTotalAmount = value;

                // The total is rounded to a multiple of 5 in the second decimal place. With
                // RoundNumber rounding to two places, 12.33 / 5 = 2.466 becomes 2.47, and 2.47 × 5
                // gives 12.35.
                var _decTotal = LANTAVIA.clsNumbers.RoundNumber(System.Convert.ToDecimal(value / 5), 2) *5;

                _decFastCashExact = LANTAVIA.clsNumbers.RoundNumber(_decTotal, 2);
                // Int floors the quotient, and adding one step gives the next multiple strictly
                // above the total. For 12.35, Next5 = (2 + 1) × 5 = 15, Next10 = 20, Next20 = 20
                // and Next50 = 50. An exact multiple such as 20 yields the following one, so
                // Next20 becomes 40.
                _decFastCashNext5 = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 5) + 1) * 5, 2);
                _decFastCashNext10 = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 10) + 1) * 10, 2);
                _decFastCashNext20 = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 20) + 1) * 20, 2);
                _decFastCashNext50 = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 50) + 1) * 50, 2);
                // These add the rounded total's cents to the next multiple. For 12.35 the cents
                // are 0.35, giving 15.35, 20.35, 20.35 and 50.35.
                _decFastCashNext5AndCoins = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 5) + 1) * 5 + (_decTotal - Microsoft.VisualBasic.Conversion.Int(_decTotal)), 2);
                _decFastCashNext10AndCoins = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 10) + 1) * 10 + (_decTotal - Microsoft.VisualBasic.Conversion.Int(_decTotal)), 2);
                _decFastCashNext20AndCoins = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 20) + 1) * 20 + (_decTotal - Microsoft.VisualBasic.Conversion.Int(_decTotal)), 2);
                _decFastCashNext50AndCoins = LANTAVIA.clsNumbers.RoundNumber((Microsoft.VisualBasic.Conversion.Int(_decTotal / 50) + 1) * 50 + (_decTotal - Microsoft.VisualBasic.Conversion.Int(_decTotal)), 2);
                // The quick-cash fields are written before this call, and TotalExtraCharges is set
                // inside it.
                UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote);
                } }

        public decimal TenderAmount {
            get => _decTenderAmount;
            // The value is passed as the tender total plus this amount without being stored into
            // _decTenderTotal. For example, a tender total of 10 and a TenderAmount of 5 are
            // judged as 15 tendered.
            set { _decTenderAmount = value; UpdateTenderAmounts(_decTenderTotal + _decTenderAmount, _dblTotalAmount, _bIsCreditNote); }
        }

        public decimal TenderTotal {
            get => _decTenderTotal;
            set { _decTenderTotal = value; UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote); }
        }

        public decimal LaybyRefundAmount {
            get => _decLaybyRefundAmount;
            set { _decLaybyRefundAmount = value; UpdateTenderAmounts(_decTenderTotal, _dblTotalAmount, _bIsCreditNote); }
        }

        /// <summary>
        /// The parameters shadow the fields of the same names, so the cash rounding below changes
        /// only the local total and leaves the order total unchanged. _decLaybyRefundAmount,
        /// _bFullyPaid, OutstandingAmount, Change and TotalExtraCharges are the state this method
        /// writes.
        /// </summary>
        private void UpdateTenderAmounts(decimal _decTenderTotal, double _dblTotalAmount, bool _bIsCreditNote) {
            if (IsLayby) {
                // LaybyWithheldPercentage is a whole-number percent here. For example, a tender of
                // 100 with 10 withheld gives a refund of 100 − 10 = 90.
                _decLaybyRefundAmount = _decTenderTotal - ((LaybyWithheldPercentage / 100) * _decTenderTotal);
            } else {
                _decLaybyRefundAmount = 0;
            }

            if (IsCash) {
                // Rounds the total to the nearest 0.05 and keeps the difference as the rounding
                // charge. For example, 12.33 rounds to 12.35, TotalExtraCharges becomes 0.02, and
                // the comparisons below use 12.35.
                var _decRounding = LANTAVIA.clsNumbers.RoundNumber(Convert.ToDecimal(_dblTotalAmount) / 5, 2) * 5 - Convert.ToDecimal(_dblTotalAmount);
                TotalExtraCharges = (double)LANTAVIA.clsNumbers.RoundNumber(_decRounding, 2);
                _dblTotalAmount = (double)LANTAVIA.clsNumbers.RoundNumber(Convert.ToDecimal(_dblTotalAmount) + Convert.ToDecimal(TotalExtraCharges), 2);
            }

            // For a negative credit-note total, tenders are negative too. Total −50 with tender
            // −50 satisfies −50 ≤ −50, so the order is fully paid with 0 outstanding; a tender of
            // −20 leaves −30 outstanding. Change is always 0 in this branch.
            if (_bIsCreditNote & _dblTotalAmount<0) { 
                if (Convert.ToDouble(_decTenderTotal) <= _dblTotalAmount) {
                    _bFullyPaid = true;
                } else {
                    _bFullyPaid = false; }
                OutstandingAmount = Convert.ToDecimal(_dblTotalAmount - Convert.ToDouble(_decTenderTotal));
                Change = 0; 

            } else {

                // Both sides are rounded to two places before the comparison. For example, a
                // tender of 20 against a total of 12.35 is fully paid, with change of 7.65
                // computed through double arithmetic.
                if (LANTAVIA.clsNumbers.RoundNumber(_decTenderTotal, 2) >= LANTAVIA.clsNumbers.RoundNumber(Convert.ToDecimal(_dblTotalAmount), 2)) {
                    _bFullyPaid = true;
                    OutstandingAmount = 0;
                    Change = Convert.ToDecimal(Convert.ToDouble(_decTenderTotal) - _dblTotalAmount);
                } else {
                    // A layby whose tender exactly equals LaybyWithheldAmount counts as settled,
                    // and the computed layby refund becomes the change.
                    if (IsLayby & _decTenderTotal == LaybyWithheldAmount) {
                        _bFullyPaid = true;
                        OutstandingAmount = 0;
                        Change = _decLaybyRefundAmount;
                    } else { 
                        _bFullyPaid = false;
                        // Underpayment leaves the positive shortfall outstanding. For example, a
                        // total of 12.35 with 10 tendered leaves 2.35.
                        OutstandingAmount = Convert.ToDecimal(_dblTotalAmount - Convert.ToDouble(_decTenderTotal));
                        Change = 0; 
                    }
                }
            }
            // _bFullyPaid is written without its setter, and OutstandingAmount, Change and
            // TotalExtraCharges are plain auto-properties, so every dependent name, raw and
            // formatted, is raised here after all values are final.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TenderAmount"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TenderTotal"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("FullyPaid"));

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("OutstandingAmount"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("Change"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyRefundAmount"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("RoundingAmountString"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("ChangeString"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("OutstandingAmountString"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TenderAmountString"));

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("TenderTotalString"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyRefundAmountString"));

            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyMinPayment"));
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("LaybyMinPaymentString"));
        }
    }
}
