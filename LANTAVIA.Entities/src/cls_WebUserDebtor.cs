/*
 * Links a web user to one debtor with a default flag, plus the underscore fields _IsDeleted,
 * _SQL_WebUserID, _DebtorNo and _DebtorName, which carry extra values beside the link.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	[Serializable()]
	public class cls_WebUserDebtor
    {
        public long ID { get; set; }
		public long WebUserID { get; set; }
		public long DebtorID { get; set; }
		public YesNoType IsDefault { get; set; }
		public bool _IsDeleted { get; set; }
		public string _SQL_WebUserID { get; set; } = "";
		public string _DebtorNo { get; set; } = "";
		public string _DebtorName { get; set; } = "";
	}
}
