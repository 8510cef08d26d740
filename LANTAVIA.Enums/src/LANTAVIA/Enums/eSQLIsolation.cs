namespace LANTAVIA.Enums
{
    /// <summary>
    /// Setting of Database Isolation
    /// </summary>
    public enum ESQLIsolation
    {
        /// <summary>
        /// 
        /// 0
        /// </summary>
        Undefined = 0,

        /// <summary>
        /// 
        /// 1
        /// </summary>
        ReadUncommitted = 1,

        /// <summary>
        /// 
        /// 2
        /// </summary>
        Snapshot = 2,

        /// <summary>
        /// Set Snapshot to Setting OFF
        /// 
        /// 30
        /// </summary>
        SnapshotTransitionToOFF = 30,

        /// <summary>
        /// Set Snapshot to Setting ON
        /// 
        /// 40
        /// </summary>
        SnapshotTransitionToON = 40
    }
}
