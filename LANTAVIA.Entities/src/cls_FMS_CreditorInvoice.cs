/*
 * Holds one creditor invoice or adjustment note with its amounts, dates, approval and payment
 * flags, and its child distributions, manifests, containers and purchase orders. Distributions are
 * an array that starts empty, while manifests, containers and purchase orders are lists that start
 * empty. Two boolean members record whether the manifest and purchase order lists have changed,
 * and this class never sets them itself. Clone gives a shallow copy that shares those collections
 * and the nested creditor and sender/receiver objects with the original.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor invoice or adjustment note (FMS_CreditorInvoice table) with distributions, manifests, containers and purchase orders.
    /// </summary>
    public class cls_FMS_CreditorInvoice
    {
        public long ID { get; set; }
        /// <summary>
        /// AdjustNoteFlag holds an eCreditorInvoiceRecType value, and AdjustNoteInvoiceID refers to
        /// another invoice by ID; this class does not check that the two agree.
        /// </summary>
        public eCreditorInvoiceRecType AdjustNoteFlag { get; set; }
        public long AdjustNoteInvoiceID { get; set; }
        public long ApprovedbyID { get; set; }
        public long BasCategoryID { get; set; }
        public double BasGSTFreeAmount { get; set; }
        public long CreditorID { get; set; }
        public long CurrencyID { get; set; }
        public double Discount { get; set; }
        public long DocReferenceID { get; set; }
        public long DocReferenceTypeID { get; set; }
        public YesNoType DoNotApplyTax { get; set; }
        public YesNoType DoNotBackCalcTax { get; set; }
        public DateTime DueDate { get; set; }
        public long EnteredByID { get; set; }
        public DateTime EnteredDate { get; set; }
        public double ExchangeRate { get; set; }
        public YesNoType FlagField1 { get; set; }
        public YesNoType FlagField2 { get; set; }
        public YesNoType FlagField3 { get; set; }
        public long GLPeriodID { get; set; }
        /// <summary>
        /// GrossAmount, NettAmount and TaxAmount are decimal, while Discount, ExchangeRate,
        /// BasGSTFreeAmount and the NumField values are double. This class does not compute gross
        /// from nett and tax, and mixing the two types needs explicit casts.
        /// </summary>
        public decimal GrossAmount { get; set; }
        public List<cls_FMS_CreditorInvoiceContainer> InvoiceContainers { get; set; } = new List<cls_FMS_CreditorInvoiceContainer>();
        public DateTime InvoiceDate { get; set; }
        /// <summary>
        /// This is an array, so adding a distribution means assigning a new array, whereas the
        /// manifest, container and purchase order collections are lists that can grow in place.
        /// </summary>
        public cls_FMS_CreditorInvoiceDist[] InvoiceDistributions { get; set; } = Array.Empty<cls_FMS_CreditorInvoiceDist>();
        public string InvoiceDoc { get; set; } = "";
        public List<cls_FMS_CreditorInvoiceManifest> InvoiceManifests { get; set; } = new List<cls_FMS_CreditorInvoiceManifest>();
        public string InvoiceNo { get; set; } = "";
        public YesNoType InvoicePrinted { get; set; }
        public List<cls_FMS_CreditorInvoicePurchaseOrder> InvoicePurchaseOrder { get; set; } = new List<cls_FMS_CreditorInvoicePurchaseOrder>();
        public string InvoiceRef { get; set; } = "";
        public YesNoType InvoiceUpdated { get; set; }
        public YesNoType IsDistributed { get; set; }
        public YesNoType IsNegativeGSTFree { get; set; }
        public DateTime LastUpdated { get; set; }
        public long LastUpdatedByID { get; set; }
        public decimal NettAmount { get; set; }
        public string Notes { get; set; } = "";
        public double NumField1 { get; set; }
        public double NumField2 { get; set; }
        public YesNoType PaymentApprovedFlag { get; set; }
        public long PaymentHoldID { get; set; }
        public long PurchaseCreditID { get; set; }
        public long PurchaseOrderID { get; set; }
        public string PurchaseOrderNo_FreeText { get; set; } = "";
        public long RecipientCreated { get; set; }
        public YesNoType ReconciliatedFlag { get; set; }
        public string Reference { get; set; } = "";
        public long SenderReceiverID { get; set; }
        public long StatusID { get; set; }
        public decimal TaxAmount { get; set; }
        public string TextField1 { get; set; } = "";
        public string TextField2 { get; set; } = "";
        public DateTime WhenApproved { get; set; }
        public bool _AutoInvoiceNo { get; set; }
        /// <summary>
        /// These flags start false, and nothing in this class sets them when InvoiceManifests or
        /// InvoicePurchaseOrder is changed, so code that edits those lists sets the matching flag
        /// itself.
        /// </summary>
        public bool _bInvoiceManifestsChanged { get; set; }
        public bool _bInvoicePurchaseOrderChanged { get; set; }
        /// <summary>
        /// _Creditor and _SenderReceiver start as new empty objects rather than null, and this
        /// class does not load them from CreditorID or SenderReceiverID.
        /// </summary>
        public cls_Creditor _Creditor { get; set; } = new cls_Creditor();
        public cls_SenderReceiver _SenderReceiver { get; set; } = new cls_SenderReceiver();

        /// <summary>
        /// MemberwiseClone copies each field value, so dates, amounts and IDs are independent in
        /// the copy. The distribution array, the three lists, _Creditor and _SenderReceiver are
        /// shared references, so editing an element through the clone also changes the original.
        /// </summary>
        public cls_FMS_CreditorInvoice Clone()
        {
            return (cls_FMS_CreditorInvoice)this.MemberwiseClone();
        }
    }
}
