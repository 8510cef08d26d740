using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Account name printed on a prompt payment distribution line.
    /// </summary>
    public class cls_FMS_Account
    {
        public string AccountName { get; set; } = "";
    }
}
