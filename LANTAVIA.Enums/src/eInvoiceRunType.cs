/// <summary>
/// Runs from 1 to 19 with no gaps (UNKNOWN is 0). Manual run kinds are spread through the list rather than grouped
/// together.
/// </summary>
public enum eInvoiceRunType
{
    Consignment = 1,
    Manual_Invoice = 2,
    Manual_CreditNotes = 3,
    All_Invoices = 4,
    WMS_Invoice = 5,
    IMS_Invoice = 6,
    SalesOrder = 7,
    Manual_Quote = 8,
    Manual_ServiceInvoice = 9,
    PurchaseCredit = 10,
    Manual_ServiceCreditNote = 11,
    Manual_Template = 12,
    // Names the callers use for the members above.
    WMS = WMS_Invoice, WarehouseInvoice = WMS_Invoice, TMS = Consignment,
    ConsignmentInvoice = Consignment,
    // Members the callers use that the list above did not hold.
    InterimTMSPreInvoice = 13, UNKNOWN = 0, WMS_Deliveries = 14, EPOD = 15, Meridian = 16,
    Standard_invoice = 17, SalesOrder_Confirmation = 18, BoxClientWMS = 19, Accrual = 20
}
