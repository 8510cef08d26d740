/*
 * Carries a point-of-sale payment as receipt header fields plus an array of cash receipt lines. A
 * second, smaller type keeps a payment amount as a decimal but exposes it to callers as a
 * formatted currency string.
 */
using LANTAVIA.Entities;
using System;
using System.Globalization;

namespace LANTAVIA.Entities
{
    public class cls_POSOrderPayment 
    {
        public DateTime ReceiptDate { get; set; }
        public long CustomerID { get; set; }
        public long BankAccountID { get; set; }
        public long PaymentMethodID { get; set; }
        public long CreditCardTypeID { get; set; }
        public long VoucherID { get; set; }
        public long EmployeeID { get; set; }
        public int TenderType { get; set; }
        public decimal TotalAmount { get; set; }
        public decimal UnallocatedCash { get; set; }
        public decimal ChangeGiven { get; set; }
        public string BatchReferenceNo { get; set; } = "";
        public string PaymentReference { get; set; } = "";
        public string AfterpayOrderNo { get; set; } = "";

        public cls_FMS_CashReceiptsLines[] Details { get; set; } = new cls_FMS_CashReceiptsLines[1];
        public string _PaymentDescription { get; set; } = "";
        public cls_POSOrderPayment()
        {
            // Runs after the property initializer and replaces its one-element array with an empty
            // one, so a new payment starts with no detail lines.
            Details = new cls_FMS_CashReceiptsLines[0];
        }
    }
    public class cls_POSOrderPaymentSummary
    {
        private decimal _decPaymentAmount = 0;
        public DateTime ReceiptDate { get; set; }
        public string PaymentType { get; set; }
        public string PaymentAmount
        {
            get { return clsNumbers.FormatCurrency(_decPaymentAmount, 2, 2); }
            // A string that fails to parse under the current culture's currency style leaves the
            // amount at zero, because TryParse writes zero to its out value on failure.
            set { decimal.TryParse(value, NumberStyles.Currency, CultureInfo.CurrentCulture, out _decPaymentAmount); }
        }
    }
}
