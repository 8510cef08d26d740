/// <summary>
/// Sales	/ Customer Order	:StatusFinancial
/// </summary>
public enum eSalesOrdFinancialStatus
{
    Entered			    = 1,
    Priced			    = 2,
    ReadyToInvoice	    = 3,
    PreInvoice			= 4,
    Invoiced			= 5,
    Cancelled			= 6,

    /// <summary>
    /// added for Enterprise no Invoicing - Order to remain active to the next process 
    /// </summary>
    Accepted            = 7,

    NonInvoiceable      = 8,

    /// <summary>
    /// OnConsignment is 9; the numbers do not follow the order of the process.
    /// </summary>
    OnConsignment       = 9,
    // Names the callers use for the members above.
    IsInvoiced = Invoiced,
    // Names the callers use for the members above.
    SalesOrderInvoicedComplete = Invoiced,
    // Members the callers use that the list above did not hold.
    NonFinancial = 10, Backordered = 11, COMPLETED = 12
}
