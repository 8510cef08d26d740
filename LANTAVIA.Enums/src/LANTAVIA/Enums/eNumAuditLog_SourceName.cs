/*
 * Numbers each source that writes an audit log entry: creditor and debtor masters, financial
 * registers, period close and open steps, assets, register status updates and operational
 * documents such as orders, consignments and manifests. Values run from 1 to 114 with no gaps,
 * grouped in regions whose headings give their ranges, and 115 to 117 follow the alias block. Each
 * alias takes the number of the member it names, so it compares equal to that member. .NET does
 * not fix which name Enum.ToString returns for a shared number.
 */
namespace LANTAVIA.Enums
{
    public enum ENumAuditLog_SourceName
    {
        Creditor = 1,
        Debtor = 2,
        BAS_Calender = 3,
        Manual_Quote = 4,
        General_Journal = 5,

        #region General

        /// <summary>
        /// The General region opens at 6, right after the five sources above, and closes at 14.
        /// </summary>
        Debtor_Notes = 6,

        Invoice_Run = 7,
        Manual_Invoice = 8,
        Manual_CreditNote = 9,
        Cash_Receipt = 10,
        Debtor_Journal = 11,
        Debtor_Budgets = 12,

        Creditor_Notes = 13,

        System_Notes = 14,

        #endregion General

        #region Creditor Advices - 15 to 28

        /// <summary>
        /// Creditor advices run from 15 to 28, matching the region heading.
        /// </summary>
        Creditor_Invoice = 15,
        Creditor_Adjustment_Note = 16,
        Creditor_Bulk_Payment = 17,
        Creditor_Payment = 18,
        Creditor_Prompt_Payment = 19,

        Cheque_Run = 20,
        Cheque_Register = 21,
        Process_EFT_Payments = 22,
        Creditor_Journals = 23,

        Manual_Bas = 24,
        Standing_Journal = 25,

        GL_Budgets = 26,

        Profit_And_Loss_Print_Format = 27,
        Balance_Sheet_Print_Format = 28,

        #endregion Creditor Advices

        #region Other CashBooks :29 - 58

        /// <summary>
        /// 29 to 33 sit before the nested period block, which fills 34 to 58.
        /// </summary>
        GL_Chart = 29,
        GL_Cost_Centre = 30,
        GL_Location = 31,
        Accounts = 32,
        GL_Matrix = 33,

        #region Period Close / Open 34 - 58

        /// <summary>
        /// This block holds period closes at 34 to 36 and period opens at 56 to 58, with branch,
        /// bank, loading and listing sources between them.
        /// </summary>
        Debtor_Period_Close = 34,
        Creditor_Period_Close = 35,
        GL_Period_Close = 36,
        Account_Reconciliation = 37,

        Branch = 38,
        Bank_Account = 39,
        Credit_Card_Account = 40,
        Debtors_Initial_Balance_Loading = 41,
        Creditors_Initial_Balance_Loading = 42,

        GL_Calender = 43,
        Parameters_Financials = 44,

        Pre_Cash_Receipt = 45,
        Pre_Creditor_Bulk_Payment = 46,

        Cheques_Listing = 47,

        GL_Dis_Invoices_And_Adjustment_Notes = 48,
        GL_Dis_Payments = 49,
        GL_Dis_Journals = 50,
        GL_Dis_Prompt_Payments = 51,

        Pre_Journal_Listing = 52,
        Journal_Listing = 53,

        End_Of_Year_Journal = 54,

        Creditor_Budgets = 55,

        Creditor_Period_Open = 56,
        Debtor_Period_Open = 57,
        GL_Period_Open = 58,

        #endregion Period Close / Open

        #endregion Other Cashbooks

        #region Assets : 59 - 62

        /// <summary>
        /// Assets take 59 to 62.
        /// </summary>
        Asset = 59,
        Asset_Product = 60,
        Asset_Depreciation = 61,
        Asset_Bulk_Depr = 62,

        #endregion Assets

        #region Update Register Statuses - 63 - 84

        /// <summary>
        /// Invoice , Manual Invoice
        /// </summary>
        Invoice = 63,

        GL_Dis_Invoices_And_Creditor_Notes = 64,

        Journal = 65,

        BAS_Period = 66,

        #region Period Open / Close Status Update - 67 - 76

        /// <summary>
        /// Open and close pairs alternate: each Open is odd and its Close is the next even number,
        /// e.g. Debtor_Receipts_Open 69 and Debtor_Receipts_Close 70.
        /// </summary>
        Period_Status_Open = 67,
        Period_Status_Close = 68,
        Debtor_Receipts_Open = 69,
        Debtor_Receipts_Close = 70,
        Debtor_Invoicing_Open = 71,
        Debtor_Invoicing_Close = 72,
        Creditor_Invoices_Open = 73,
        Creditor_Invoices_Close = 74,
        Creditor_Payments_Open = 75,
        Creditor_Payments_Close = 76,

        #endregion Period Open / Close Status Update

        #region Register Status Update - 77 - 84

        /// <summary>
        /// Register status updates fill 77 to 84, which closes the outer region at 84.
        /// </summary>
        Invoice_Update = 77,
        Debtor_Journal_Update = 78,
        Invoice_And_Adjustment_Notes_Update = 79,
        Creditor_Journals_Update = 80,
        Journal_Update = 81,
        Initial_Loading_Debtors_Update = 82,
        Initial_Loading_Creditors_Update = 83,
        ManifestFinancialStatus_Update = 84,

        #endregion Register Status Update

        #endregion Update Register Statuses

        /// <summary>
        /// From 85 to 114 the values follow on one by one, outside any region.
        /// </summary>
        GL_Mapping = 85,
        DIRECT_DEBIT_EFT = 86,
        DocumentStorage = 87,
        Manual_Service_CreditNote = 88,
        Creditor_Service_Adjustment = 89,
        Manual_Service_Invoice = 90,
        Manual_Tax = 91,
        Creditor_Service_Invoice = 92,
        Multi_Company_Account_Mapping = 93,
        Multi_Company_Cost_Centre_Mapping = 94,
        Multi_Company_Company_Child = 95,
        SalesOrder = 96,
        VALLATRO_Formula = 97,
        VALLATRO_Procedure = 98,
        Fleet = 99,
        Creditor_InvoiceAndPayment = 100,
        Cash_Flow_Print_Format = 101,
        Customer_Order = 102,
        Consignment = 103,
        Manifest = 104,
        ProductSerialNoEdit = 105,
        Customer_Order_Bulk_Slip = 106,
        ManifestLine_Status_Update = 107,
        lantaviaMobile = 108,
        InventoryDistributions = 109,
        User = 110,
        Debtor_Journal_Reverse = 111,
        Creditor_Journal_Reverse = 112,
        StockOrder = 113,
        ManualInvoiceTemplate = 114,
        // Names the callers use for the members above.
        Stock_Order = StockOrder, eCustomerOrder = Customer_Order,
        // Names the callers use for the members above.
        frmUser = User,
        // Names the callers use for the members above.
        cls_DocumentStorage = DocumentStorage, clsStockOrder = Stock_Order,
        /// <summary>
        /// TMS_Consignment is 103. seCustomerOrder names eCustomerOrder, which is itself an alias
        /// of Customer_Order, so both resolve to 102, just as clsStockOrder resolves through
        /// Stock_Order to 113.
        /// </summary>
        TMS_Consignment = Consignment, seCustomerOrder = eCustomerOrder,
        /// <summary>
        /// clsCreditorJournal is 23 and ASN_DEBTOR_JOURNAL_REVERSE is 111.
        /// </summary>
        clsCreditorJournal = Creditor_Journals, ASN_DEBTOR_JOURNAL_REVERSE = Debtor_Journal_Reverse,
        /// <summary>
        /// ASN_DEBTOR_JOURNAL equals Debtor_Journal, which is 11.
        /// </summary>
        ASN_DEBTOR_JOURNAL = Debtor_Journal,
        // Members the callers use that the list above did not hold.
        clsStockOrderReceipt = 115, BackendOrder = 116, FMS_Journal_Header = 117
    }
}
