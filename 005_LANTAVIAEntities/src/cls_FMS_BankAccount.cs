using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Company bank account.
    /// </summary>
    public class cls_FMS_BankAccount
    {
        public cls_Param _FMS_BANK { get; set; }
    }
}
