/*
 * Carries an invoice or credit note as one object: customer, sender and receiver details, totals,
 * status and cancellation data, plus its lines and GL distributions as arrays. Nothing here works
 * out SubTotal, TotalTax or TotalAmount from the lines or checks them against each other; each
 * holds whatever the caller sets.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Invoice or credit note (FMS_InvoiceHeader table) with its lines and distributions; the Text/Num/Date/FlagFields are free fields whose meaning depends on the invoice type.
    /// </summary>
    public class cls_FMS_InvoiceHeader
    {
        public long ID { get; set; }
        /// <summary>
        /// An invoice that was never cancelled still has a CancelledDate, equal to
        /// DateTime.MinValue, while CancelledUserID and CancelReasonID stay at 0.
        /// </summary>
        public DateTime CancelledDate { get; set; }
        public long CancelledUserID { get; set; }
        public long CancelReasonID { get; set; }
        public YesNoType ConsolidateInv { get; set; }
        public long CreditNotesInvoiceID { get; set; }
        public long CurrencyID { get; set; }
        public long CustAddrID { get; set; }
        public string CustCode { get; set; } = "";
        public string CustContact { get; set; } = "";
        public long CustID { get; set; }
        public string CustName { get; set; } = "";
        public DateTime DateField1 { get; set; }
        public DateTime DateField2 { get; set; }
        public DateTime DateField3 { get; set; }
        /// <summary>
        /// ExchangeRate is double while the totals are decimal, so converting an amount with it
        /// needs an explicit cast.
        /// </summary>
        public double ExchangeRate { get; set; }
        public YesNoType FlagField1 { get; set; }
        public YesNoType FlagField2 { get; set; }
        public YesNoType FlagField3 { get; set; }
        public long GLPeriodID { get; set; }
        public long IntervalID { get; set; }
        /// <summary>
        /// Both arrays start empty rather than null, so a header built in code can be iterated
        /// before any lines are added; each child carries InvoiceHeaderID back to this header.
        /// </summary>
        public cls_FMS_InvoiceDistribution[] InvoiceDistributions { get; set; } = Array.Empty<cls_FMS_InvoiceDistribution>();
        public cls_FMS_InvoiceLines[] InvoiceLines { get; set; } = Array.Empty<cls_FMS_InvoiceLines>();
        public decimal InvoiceMinimum { get; set; }
        public string InvoiceNo { get; set; } = "";
        public YesNoType InvoicePrintedFlag { get; set; }
        public long InvoiceRunID { get; set; }
        public YesNoType InvoiceUpdated { get; set; }
        public YesNoType IsDistributed { get; set; }
        public long LanguageID { get; set; }
        public string Notes { get; set; } = "";
        /// <summary>
        /// NumField1 to NumField10 are double here, while cls_FMS_InvoiceLines types its NumField1
        /// as long, so copying between those two needs a conversion.
        /// </summary>
        public double NumField1 { get; set; }
        public double NumField10 { get; set; }
        public double NumField2 { get; set; }
        public double NumField3 { get; set; }
        public double NumField4 { get; set; }
        public double NumField5 { get; set; }
        public double NumField6 { get; set; }
        public double NumField7 { get; set; }
        public double NumField8 { get; set; }
        public double NumField9 { get; set; }
        public long PrintingLayoutID { get; set; }
        public long ReceiverAddrID { get; set; }
        public string ReceiverCode { get; set; } = "";
        public long ReceiverID { get; set; }
        public long ReplacementDetailID { get; set; }
        public DateTime ScheduledStartDate { get; set; }
        public long SenderAddrID { get; set; }
        public string SenderCode { get; set; } = "";
        public long SenderID { get; set; }
        public long StatusID { get; set; }
        /// <summary>
        /// SubTotal, TaxReported and the Total properties are decimal, unlike the double amounts on
        /// the lines and distributions.
        /// </summary>
        public decimal SubTotal { get; set; }
        public decimal TaxReported { get; set; }
        public long TemplateID { get; set; }
        public string TextField1 { get; set; } = "";
        public string TextField10 { get; set; } = "";
        public string TextField11 { get; set; } = "";
        public string TextField12 { get; set; } = "";
        public string TextField13 { get; set; } = "";
        public string TextField14 { get; set; } = "";
        public string TextField15 { get; set; } = "";
        public string TextField2 { get; set; } = "";
        public string TextField3 { get; set; } = "";
        public string TextField4 { get; set; } = "";
        public string TextField5 { get; set; } = "";
        public string TextField6 { get; set; } = "";
        public string TextField7 { get; set; } = "";
        public string TextField8 { get; set; } = "";
        public string TextField9 { get; set; } = "";
        public decimal TotalAmount { get; set; }
        public decimal TotalExtras { get; set; }
        public decimal TotalTax { get; set; }
        public long Type_InvCred { get; set; }
        public YesNoType WasExported { get; set; }
        /// <summary>
        /// Nothing in the class derives these underscore-prefixed values from Type_InvCred or
        /// CreditNotesInvoiceID, so they hold only what callers assign.
        /// </summary>
        public string _CreditNotesInvoiceCode { get; set; } = "";
        public bool _IsCreditNotes { get; set; }
        public bool _IsManualTemplate { get; set; }
        public bool _IsQuote { get; set; }
        public bool _IsServiceInvoiceCreditNote { get; set; }
    }
}
