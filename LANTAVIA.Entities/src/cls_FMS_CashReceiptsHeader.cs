using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Cash receipt (FMS_CashReceiptsHeader table) with its allocation lines.
    /// </summary>
    public class cls_FMS_CashReceiptsHeader
    {
        /// <summary>
        /// Amount per debtor ID. Reading a debtor that is not in it yet gives 0, so callers can add to
        /// an entry with += before it exists.
        /// </summary>
        public class DebtorAmounts : Dictionary<long, decimal>
        {
            public new decimal this[long lDebtorID]
            {
                get { return TryGetValue(lDebtorID, out decimal decAmount) ? decAmount : 0; }
                set { base[lDebtorID] = value; }
            }
        }

        public long ID { get; set; }
        /// <summary>
        /// Printed by clsPrintCashReceipt, which reads _AdjustmentTypeCode, _AdjustmentTypeDesc and
        /// Amount from each item; nothing in the code fills the list or names its item type.
        /// </summary>
        public List<object> Adjustments { get; set; } = new List<object>();
        public string AfterpayOrderNo { get; set; } = "";
        public YesNoType AutoCalculateFlag { get; set; }
        public long BankAccountID { get; set; }
        public string BatchReferenceNo { get; set; } = "";
        public decimal ChangeGiven { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime CreditCardExpiryDate { get; set; }
        public string CreditCardNameOnCard { get; set; } = "";
        public string CreditCardNo { get; set; } = "";
        public long CreditCardTypeID { get; set; }
        public long CurrencyID { get; set; }
        public long CustomerID { get; set; }
        public string DDChequeBank { get; set; } = "";
        public string DDChequeBSB_Branch { get; set; } = "";
        public string DDChequeReferenceNo { get; set; } = "";
        public string DDPayeeName { get; set; } = "";
        public cls_FMS_CashReceiptsLines[] Details { get; set; } = Array.Empty<cls_FMS_CashReceiptsLines>();
        public decimal ExchangeRate { get; set; }
        public string FolioNo { get; set; } = "";
        public long GLPeriodID { get; set; }
        public YesNoType IsDistributed { get; set; }
        public YesNoType IsPercentageDiscount { get; set; }
        public YesNoType ParentFlag { get; set; }
        public long PaymentMethodID { get; set; }
        public string PaymentReference { get; set; } = "";
        public long ProFormaInvoiceID { get; set; }
        public DateTime ReceiptDate { get; set; }
        public string ReceiptNo { get; set; } = "";
        public YesNoType ReconciliatedFlag { get; set; }
        public double SettlementDiscount { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// Printed by clsPrintCashReceipt; nothing in the code fills the list or names its item type.
        /// </summary>
        public List<object> SubLines { get; set; } = new List<object>();
        public decimal TotalAmount { get; set; }
        public decimal UnAllocatedAdjustment { get; set; }
        public decimal UnAllocatedCash { get; set; }
        public decimal UnAllocatedDiscount { get; set; }
        public long VoucherID { get; set; }
        public long WarehouseID { get; set; }
        public List<cls_FMS_WithholdingTax> WithholdingTax { get; set; } = new List<cls_FMS_WithholdingTax>();
        public cls_FMS_WithholdingTaxForm WithholdingTaxForm { get; set; } = new cls_FMS_WithholdingTaxForm();
        public string _CustomerCode { get; set; } = "";
        public string _CustomerName { get; set; } = "";
        public DebtorAmounts _DebtorDiscountAmount { get; set; } = new DebtorAmounts();
        public DebtorAmounts _DebtorReceiptAmount { get; set; } = new DebtorAmounts();
        public YesNoType _IsWithholdingTax { get; set; }
        public double _SettlementDiscountAmount { get; set; }
        public YesNoType _WasWithholdingTax { get; set; }
    }
}
