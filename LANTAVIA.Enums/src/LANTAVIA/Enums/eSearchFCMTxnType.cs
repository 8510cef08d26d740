namespace LANTAVIA.Enums
{
    /// <summary>
    /// Chooses which transaction set a search reads: debtor invoice transactions or the FCM
    /// register lines.
    /// </summary>
    public enum eSearchFCMTxnType
    {
        Debtor_Invoice_Txn = 1,
        FCM_Register_Lines = 2,
        // Members the callers use that the list above did not hold.
        SearchByInvoiceTxn = 3, LoadFromHire = 4
    }
}
