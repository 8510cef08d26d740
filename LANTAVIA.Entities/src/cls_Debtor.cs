/*
 * Holds one debtor account as a flat set of settable properties, with its child records (GL
 * accounts, subcontractors, document formats, comms details, e-mail addresses and telephone
 * numbers) held as arrays, and its custom values, two addresses and delivery charge accounts held
 * as owned objects. Every string starts as "", every array as empty and every nested object and
 * list as a new instance, so a freshly built debtor can be read without null checks except for
 * Logo and _TradingTerms, which start null. Clone makes a shallow copy, so the copy shares all of
 * those child arrays, lists and objects with the original.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Debtor (customer) account (Debtor table) with its addresses, contacts, comms details and custom fields.
    /// </summary>
    public class cls_Debtor
    {
        /// <summary>
        /// Stays 0 until assigned; the child records below carry their own DebtorID, and this class
        /// never copies this value into them.
        /// </summary>
        public long ID { get; set; }
        /// <summary>
        /// Array.Empty gives a shared zero-length array, so an unset debtor has no GL accounts.
        /// Arrays cannot grow, so adding a row means assigning a new, longer array.
        /// </summary>
        public cls_DebtorGLAccount[] DebtorGLAccounts { get; set; } = Array.Empty<cls_DebtorGLAccount>();
        public cls_DebtorSubcontractor[] DebtorSubcontractors { get; set; } = Array.Empty<cls_DebtorSubcontractor>();
        public cls_DebtorDocumentFormat[] DocumentFormats { get; set; } = Array.Empty<cls_DebtorDocumentFormat>();
        public string ABN { get; set; } = "";
        public long AccountStatusID { get; set; }
        /// <summary>
        /// Active, CreditCheck, OrderNoRequired and the other int switches default to 0, while the
        /// YesNoType switches default to the enum's zero value, so the two kinds are tested
        /// differently.
        /// </summary>
        public int Active { get; set; }
        public YesNoType AllowConsolidatedPricing { get; set; }
        public long AltCustomerGroupID { get; set; }
        public long ApplyDGRateChargeType { get; set; }
        public YesNoType ApplyDGRateFlag { get; set; }
        public YesNoType AttachConnoteListToInvoiceEmail { get; set; }
        public YesNoType AttachInvoiceSummary { get; set; }
        public int AutoPrintConsignLabel { get; set; }
        public int AutoPrintConsignment { get; set; }
        public YesNoType AutoPrintEDIConsignment { get; set; }
        public string BillingAccount { get; set; } = "";
        public YesNoType CN_Line_CubicMandatory { get; set; }
        public YesNoType CN_Line_WeightMandatory { get; set; }
        public string CompBranch { get; set; } = "";
        public long ConsignBarcodeFmtID { get; set; }
        public long ConsignmentPickupOptionID { get; set; }
        public long ConsignmentPricingMethod { get; set; }
        public string ConsignPrinterName { get; set; } = "";
        public long CostCentreID { get; set; }
        public int CreditCheck { get; set; }
        /// <summary>
        /// CreditLimit and CurrentBalance are double, while PercOverAllowed, PercUnderAllowed and
        /// SupportFeeIncasePerc are decimal and GroupCreditLimit is an int. Comparing or combining
        /// values across these types needs an explicit cast between double and decimal.
        /// </summary>
        public double CreditLimit { get; set; }
        public int CreditorAppicationlOnFile { get; set; }
        public long CreditTypeID { get; set; }
        public long CurrencyID { get; set; }
        public double CurrentBalance { get; set; }
        /// <summary>
        /// Starts as a new object with an empty value list and DebtorID 0; this class does not link
        /// it to this debtor's ID.
        /// </summary>
        public cls_DebtorCustomFields CustomFields { get; set; } = new cls_DebtorCustomFields();
        public long CustomGroupID { get; set; }
        public string CustomMessageDG { get; set; } = "";
        /// <summary>
        /// The date properties have no initializer, so an unset date holds DateTime.MinValue (1
        /// January of year 1) rather than null. Code can only recognise a missing date by that
        /// value.
        /// </summary>
        public DateTime DateClosed { get; set; }
        public DateTime DateOpened { get; set; }
        public DateTime DateReceivership { get; set; }
        public int DaysEarlyAllowed { get; set; }
        public int DaysLateAllowed { get; set; }
        /// <summary>
        /// Starts as a shared empty array, like the other child arrays, so it can be enumerated at
        /// once with zero passes.
        /// </summary>
        public cls_DebtorCommsDetails[] DebtorCommsDetails { get; set; } = Array.Empty<cls_DebtorCommsDetails>();
        public string DebtorName { get; set; } = "";
        public string DebtorNo { get; set; } = "";
        public long DebtorPricingMethod { get; set; }
        public string DefaultBank { get; set; } = "";
        public string DefaultBSB { get; set; } = "";
        public string DefaultFileLocation { get; set; } = "";
        public YesNoType DelivDocPrintFreightCharges { get; set; }
        public YesNoType DelivDocPrintPickFees { get; set; }
        public YesNoType DelivDocPrintProductSell { get; set; }
        public long DeliveryRunID { get; set; }
        public int DeliverySequenceInRun { get; set; }
        public string DespatchCopyNames { get; set; } = "";
        public int DocumentCopies { get; set; }
        public YesNoType EDIResponseNonImported { get; set; }
        /// <summary>
        /// EmailAddresses and TelephoneNumbers also start empty, so a debtor with no contacts
        /// yields no entries rather than null.
        /// </summary>
        public cls_Email[] EmailAddresses { get; set; } = Array.Empty<cls_Email>();
        public string ExternalIdentifier { get; set; } = "";
        public long FinanceBankAccountID { get; set; }
        public YesNoType FinancedFlag { get; set; }
        public DateTime FixedPricingDate { get; set; }
        public long FranchiseID { get; set; }
        public int FreeStorageDays { get; set; }
        public int GroupCreditLimit { get; set; }
        public long InsuranceChargeType { get; set; }
        public YesNoType InsuranceFlag { get; set; }
        public long InvoiceIntervalID { get; set; }
        public long InvoiceMethodID { get; set; }
        public int InvoiceParent { get; set; }
        public long InvoiceTypeID { get; set; }
        public YesNoType IsParent { get; set; }
        public long ItemCommodityID { get; set; }
        public string LabelPrinterName { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        /// <summary>
        /// Has no initializer and starts null, unlike the other reference members.
        /// System.Drawing.Image is disposable, and a Clone shares this same image instance with the
        /// original.
        /// </summary>
        public System.Drawing.Image Logo { get; set; }
        public double MinimumOrderValue { get; set; }
        public int MinShelfLifePerc { get; set; }
        public int MinTrolleyLevel { get; set; }
        public string Notes { get; set; } = "";
        /// <summary>
        /// OperationalAddress holds the address object and OperationalAddressID holds its key; this
        /// class keeps no link between them, so setting one leaves the other unchanged.
        /// </summary>
        public cls_Address OperationalAddress { get; set; } = new cls_Address();
        public long OperationalAddressID { get; set; }
        public long OperationalBranchID { get; set; }
        public string OperationalContactPerson { get; set; } = "";
        public YesNoType OperationalSame { get; set; }
        public int OrderNoRequired { get; set; }
        public YesNoType OverrideDefaultDespatchCopyNames { get; set; }
        public YesNoType OverseasDebtor { get; set; }
        public long PalletCommodityID { get; set; }
        public long ParentID { get; set; }
        public int Partial_BackOrder { get; set; }
        public long PaymentDetailID { get; set; }
        public decimal PercOverAllowed { get; set; }
        public decimal PercUnderAllowed { get; set; }
        public DateTime PickupCutOffTime { get; set; }
        /// <summary>
        /// PostalAddress and PostalAddressID are likewise independent, and PostalAddress starts as
        /// a new empty address rather than null.
        /// </summary>
        public cls_Address PostalAddress { get; set; } = new cls_Address();
        public long PostalAddressID { get; set; }
        public long PostalBranchID { get; set; }
        public string PostalContactPerson { get; set; } = "";
        public long PricingCodeID { get; set; }
        public YesNoType PrintInvoice { get; set; }
        public YesNoType PromptAddConsignments { get; set; }
        public int ProofOfDelivery { get; set; }
        public YesNoType RequireEPGFlag { get; set; }
        public long SalesAreaID { get; set; }
        public double SalesDiscountPercentage { get; set; }
        public long SalesGroupID { get; set; }
        public long SalesManID { get; set; }
        public double SettlementDiscountPercentage { get; set; }
        public YesNoType ShowSKUInInvoiceAttachment { get; set; }
        public YesNoType StatementOutstandingInvOnly { get; set; }
        public YesNoType StatementPrint { get; set; }
        public YesNoType StockReturnOnHold { get; set; }
        public YesNoType SundryFlag { get; set; }
        public decimal SupportFeeIncasePerc { get; set; }
        public string TaxExempt { get; set; } = "";
        public YesNoType TaxExemptFlag { get; set; }
        public long TaxTypeID { get; set; }
        public cls_Telephone[] TelephoneNumbers { get; set; } = Array.Empty<cls_Telephone>();
        public long TermsID { get; set; }
        public string TMSReferenceNumber { get; set; } = "";
        public string TradingName { get; set; } = "";
        public YesNoType UseCustomMessageDG { get; set; }
        public YesNoType UseDebtorRateOnlyFlag { get; set; }
        public YesNoType UseLogoDangerousGoodsDoc { get; set; }
        public YesNoType UseLogoOnDespatchDoc { get; set; }
        public string UserDef1 { get; set; } = "";
        public string UserDef2 { get; set; } = "";
        public string UserDef3 { get; set; } = "";
        public string UserDef4 { get; set; } = "";
        public long WeightBasicChargeMethod { get; set; }
        public long WMSInvoiceEmailFormatID { get; set; }
        public long WMSInvoicePrintingFormatID { get; set; }
        public string WMSReferenceNumber { get; set; } = "";
        public bool _AutoNumber { get; set; }
        public bool _CreateSenderReceiver { get; set; }
        public bool _LogoHasChanged { get; set; }
        /// <summary>
        /// Has no initializer, so it starts null, even though the members around it start with
        /// values.
        /// </summary>
        public cls_Param _TradingTerms { get; set; }
        /// <summary>
        /// Unlike the child arrays, this is a List, so entries can be added in place; it starts
        /// empty.
        /// </summary>
        public List<cls_DeliveryChargeAccount> _typDeliveryChargeAccounts { get; set; } = new List<cls_DeliveryChargeAccount>();

        /// <summary>
        /// MemberwiseClone copies each field value. Value-type members become independent copies,
        /// but arrays, lists, the two addresses, CustomFields, Logo and _TradingTerms are
        /// references. Changing an element of DebtorGLAccounts or a property of PostalAddress on
        /// the clone therefore changes the original too; only reassigning a whole member on one
        /// side separates them.
        /// </summary>
        public cls_Debtor Clone()
        {
            // The cast is needed because MemberwiseClone returns object; it succeeds because the
            // copy has the same runtime type as this instance.
            return (cls_Debtor)this.MemberwiseClone();
        }
    }
}
