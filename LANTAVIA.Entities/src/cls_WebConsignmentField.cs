/*
 * Serializable link between a web user and a consignment field, with an underscore-prefixed string
 * kept next to WebUserID.
 */
using System;
using System.Dynamic;

namespace LANTAVIA.Entities
{
	[Serializable]
    public class cls_WebConsignmentField
    {
		public long ID { get; set; }
		public long WebUserID { get; set; }
		public long ConsignmentFieldID { get; set; }

        public string _SQL_WebUserID { get; set; } = "";

		public cls_WebConsignmentField()
		{
		}
	}
}
