namespace LANTAVIA.Enums
{
    /// <summary>
    /// Connection Status
    /// </summary>
    public enum EConnectStatusType
    {
        /// <summary>
        /// Con_Status = 'C'
        /// </summary>
        Connected = 1,
        
        /// <summary>
        /// Con_Status = 'D'
        /// </summary>
        Disconnected = 0,
        // Names the callers use for the members above.
        eConnected = Connected,
        // Names the callers use for the members above.
        ecsDisconnected = Disconnected
    }
}
