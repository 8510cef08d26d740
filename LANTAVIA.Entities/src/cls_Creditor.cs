/*
 * Plain data holder for a creditor with its GL accounts and two addresses. The collection and the
 * addresses start non-null, so code can read OperationalAddress or loop over CreditorGLAccounts on
 * a new creditor without null checks.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Creditor (supplier) account.
    /// </summary>
    public class cls_Creditor
    {
        public long ID { get; set; }
        public string ABN { get; set; } = "";
        public string Code { get; set; } = "";
        public string CompBranch { get; set; } = "";
        /// <summary>
        /// Array.Empty returns a shared zero-length array, so accounts are added by assigning a new
        /// array rather than by appending to this one.
        /// </summary>
        public cls_CreditorGLAccount[] CreditorGLAccounts { get; set; } = Array.Empty<cls_CreditorGLAccount>();
        public long CreditorTypeID { get; set; }
        public YesNoType IsOverseasCreditor { get; set; }
        public string LodgementReference { get; set; } = "";
        public string Name { get; set; } = "";
        public string Notes { get; set; } = "";
        public cls_Address OperationalAddress { get; set; } = new cls_Address();
        /// <summary>
        /// The address IDs sit beside the address objects, and this class does not keep the two in
        /// step.
        /// </summary>
        public long OperationalAddressID { get; set; }
        public string OperationalContactPerson { get; set; } = "";
        public cls_Address PostalAddress { get; set; } = new cls_Address();
        public long PostalAddressID { get; set; }
        public string PostalContactPerson { get; set; } = "";
        public long TermsID { get; set; }
        public string UserDef1 { get; set; } = "";
        public string UserDef2 { get; set; } = "";
        public string UserDef3 { get; set; } = "";
        public string UserDef4 { get; set; } = "";
    }
}
