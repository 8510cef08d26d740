namespace LANTAVIA.Enums
{
    /// <summary>
    /// The action of a ServerQueue entry (ServerQueue.ActionEnum), one numbering for every
    /// reference type. The stock movement picks use 42, 43 and 45, which
    /// clsServerQueue.StockMovementAndSalesOrderPicks compares as plain numbers.
    /// </summary>
    public enum eServerQueueAction
    {
        Pick = 1,
        AutoPick = 2,
        Despatch = 3,
        PickDespatchTerminate = 4,
        ReceiptNew = 5,
        CustomerOrderBulkPick = 6,
        CustomerOrderBulkPick_Consolidated = 7,
        Create = 1, // a consignment to reprice, as clsConsignment.QueueForReprice queues it
        Update = 9,
        // Names the callers use for the members above: a pick that ships what it picked, and
        // the despatch entry queued after it.
        PickDespatch = Pick,
        CustomerOrderDespatch = Despatch
    }
}
