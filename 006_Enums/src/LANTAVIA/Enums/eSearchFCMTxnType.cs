namespace LANTAVIA.Enums
{
    /// <summary>
    /// Chooses which transaction set a search reads: debtor invoice transactions or the FCM
    /// register lines.
    /// </summary>
    public enum eSearchFCMTxnType
    {
        Debtor_Invoice_Txn = 1,
        FCM_Register_Lines = 2
    }
}
