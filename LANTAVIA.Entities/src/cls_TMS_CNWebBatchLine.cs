/*
 * Ties one consignment ID to a web batch through TMS_CNWebBatchID, using plain get/set properties;
 * both IDs stay zero until set.
 */
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_TMS_CNWebBatchLine
	{
		private long _ID;
		private long _TMS_CNWebBatchID;
		private long _ConsignmentID;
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

		public long TMS_CNWebBatchID
		{
			get
			{
				return _TMS_CNWebBatchID;
			}
			set
			{
				_TMS_CNWebBatchID = value;
			}
		}

		public long ConsignmentID
		{
			get
			{
				return _ConsignmentID;
			}
			set
			{
				_ConsignmentID = value;
			}
		}
	}
}
