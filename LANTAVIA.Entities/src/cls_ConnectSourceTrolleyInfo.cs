using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One trolley as returned by ConnectSource (deserialised from JSON).
    /// </summary>
    public class cls_ConnectSourceTrolleyInfo
    {
        public string serialNumber { get; set; } = "";
    }
}
