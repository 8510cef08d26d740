/// <summary>
/// Core kinds run 1–23. Appended names either alias them, so Receipt and PO both equal STOCKRECEIPT
/// (1) and Sales equals STOCKDESPATCH (2), or take new values 24–26, 29, 32 and 37–39. Numbers such
/// as 27 or 30 have no name, and ToString on an aliased value may return any of its names.
/// </summary>
public enum StockTransType
{
    STOCKRECEIPT = 1,
    STOCKDESPATCH = 2,
    STOCKMOVEMENT = 3,
    RMJOB = 4,
    STOCKADJUST = 5,
    MFGJOBCOMPLETION = 6,
    MFGJOBISSUE = 7,
    BATCHCARDCOMPLETION = 8,
    BATCHCARDISSUE = 9,
    STOCKTAKE = 10,
    STOCKPICK = 11,
    PUTAWAY = 12,
    PALLETDESPATCH = 13,
    PURCHASECREDIT = 14,
    STOCKREGRADE = 15,
    REMOVESHIPPER = 16,
    RETURNSHIPPER = 17,
    TYREENTRY = 18,
    REVERSEDESPATCH = 19,
    STOCKRETURN = 20,
    KITASSEMBLY = 21,
    PALLETADJUST = 22,
    CONSOLIDATED = 23,
    // Names the callers use for the members above.
    Receive_ReverseDespatch = REVERSEDESPATCH, Receipt = STOCKRECEIPT,
    // Members the callers use that the list above did not hold.
    Adjust_LocationTransfer = 24, WH_Batch_Increase = 25, ReturnedForRelease = 26, MFG = MFGJOBISSUE,
    Sale_Despatch = STOCKDESPATCH, Return_ReverseReceipt = 29, tSTKJOBCOMPLETE = MFGJOBCOMPLETION, Subtraction = STOCKDESPATCH,
    Issue_ = 32, Pick_Out = STOCKPICK, PO = STOCKRECEIPT, POD = REVERSEDESPATCH, Sales = STOCKDESPATCH, Return_ReverseDelivery = 37,
    Despatch_Void = 38, Put_Away_Rollback = 39, Manufacturing_Consumption = MFGJOBISSUE, SMT = STOCKMOVEMENT
}
