/*
 * Holds a web batch with its number, sequence, creation stamp and creator, and a list of lines
 * that starts empty. Adding a line does not set that line's TMS_CNWebBatchID.
 */
using System;
using LANTAVIA;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	public class cls_TMS_CNWebBatch
	{
		private long _ID;
		public string WebBatchNumber { get; set; } = "";
		public int Sequence { get; set; }
		public DateTime DateCreated { get; set; }
		public long CreatedByWebUserID { get; set; }
		public List<cls_TMS_CNWebBatchLine> Lines { get; set; } = new List<cls_TMS_CNWebBatchLine>();

		public long ID
		{
			get
			{
				return _ID;
			}
			set
			{
				_ID = value;
			}
		}
	}
}
