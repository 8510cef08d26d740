/*
 * Places one postcode ID in a subcontractor zone, together with a depot code as text, using plain
 * accessors. The depot code starts empty and is not tied to any depot ID.
 */
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_TMS_SubcontractorZoneLine
	{

		private long _ID;
		private long _SubcontractorZoneID;
		private long _PostCodeID;
		private string _DepotCode = "";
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

		public long SubcontractorZoneID
		{
			get
			{
				return _SubcontractorZoneID;
			}
			set
			{
				_SubcontractorZoneID = value;
			}
		}

		public long PostCodeID
		{
			get
			{
				return _PostCodeID;
			}
			set
			{
				_PostCodeID = value;
			}
		}

		public string DepotCode
		{
			get
			{
				return _DepotCode;
			}
			set
			{
				_DepotCode = value;
			}
		}
	}
}
