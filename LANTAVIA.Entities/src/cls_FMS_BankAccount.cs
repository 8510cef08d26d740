/*
 * Holds a bank account's name, number, BSB and bank ID, plus a _FMS_BANK parameter object that
 * starts null.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Company bank account.
    /// </summary>
    public class cls_FMS_BankAccount
    {
        public string AccountName { get; set; } = "";
        public string AccountNo { get; set; } = "";
        public long BankID { get; set; }
        public string BSBNo { get; set; } = "";
        public cls_Param _FMS_BANK { get; set; }
    }
}
