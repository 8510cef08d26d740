/*
 * Holds a web user account: login name, password and display name, the linked debtor, access and
 * read-only flags, a failed login count, two-factor settings, emails, consignment fields and extra
 * debtor links. The class is marked Serializable.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	[Serializable()]
	public class cls_WebUser
	{

		public long ID { get; set; }
		public string UserName { get; set; } = "";
		public string Password { get; set; } = "";
		public string DisplayName { get; set; } = "";
		/// <summary>
		/// Active and AllowAddressEdit start as Yes; every other YesNoType flag in this class
		/// starts at the enum's zero value.
		/// </summary>
		public YesNoType Active { get; set; } = YesNoType.Yes;
		public long DebtorID { get; set; }
		public System.DateTime LastUpdated { get; set; }
		public YesNoType HidePricing { get; set; }
		public YesNoType ViewUserOwnConsignment { get; set; }
		public long ConsignPrefixID { get; set; }
		public YesNoType AllowAddressEdit { get; set; } = YesNoType.Yes;
		public YesNoType ReadOnlyWMS { get; set; }
		public YesNoType ReadOnlyTMS { get; set; }
		public YesNoType ReadOnlyIMS { get; set; }
		public long FunctionGroupID { get; set; }
		/// <summary>
		/// FailedLoginAttempts is a plain int, and this class has no reset or limit logic for it.
		/// </summary>
		public int FailedLoginAttempts { get; set; }
		public YesNoType ShowOnlyLinkedReceivers { get; set; }
		public YesNoType ShowChildRecords { get; set; }
		public List<cls_WebConsignmentField> WebConsignmentField { get; set; } = new List< cls_WebConsignmentField>();
		public long SenderReceiverID { get; set; }
		public YesNoType LockWarehouse { get; set; }
		public YesNoType PasswordResetRequired { get; set; }
		public YesNoType TwoFactorEnabled { get; set; }
		public YesNoType ByPassMFA { get; set; }
		public string TwoFactorSecret { get; set; } = "";
        /// <summary>
        /// Email has no initializer and is null until assigned, while both lists start empty.
        /// </summary>
        public cls_Email[] Email { get; set; }
        public List<cls_WebUserDebtor> WebUserDebtors { get; set; } = new List<cls_WebUserDebtor>();

    }
}
