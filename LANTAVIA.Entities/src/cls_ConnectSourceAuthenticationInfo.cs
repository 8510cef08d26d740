using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Token returned by the ConnectSource login call (deserialised from JSON).
    /// </summary>
    public class cls_ConnectSourceAuthenticationInfo
    {
        public string access_token { get; set; } = "";
    }
}
