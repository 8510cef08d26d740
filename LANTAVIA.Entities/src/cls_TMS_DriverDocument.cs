/*
 * Holds one document attached to a driver: a stored file name, a separate display name, when it
 * was added and by whom. Both names start empty. Nothing here checks that they refer to an
 * existing file or that the two names agree.
 */
using System;
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_TMS_DriverDocument
	{

		private long _ID;
		private long _DriverID;
		private string _FileName = "";
		private string _DisplayFileName = "";
		private DateTime _WhenAdded;
		private long _AddedByID;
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

		public long DriverID
		{
			get
			{
				return _DriverID;
			}
			set
			{
				_DriverID = value;
			}
		}

		public string FileName
		{
			get
			{
				return _FileName;
			}
			set
			{
				_FileName = value;
			}
		}

		public string DisplayFileName
		{
			get
			{
				return _DisplayFileName;
			}
			set
			{
				_DisplayFileName = value;
			}
		}

		public DateTime WhenAdded
		{
			get
			{
				return _WhenAdded;
			}
			set
			{
				_WhenAdded = value;
			}
		}

		public long AddedByID
		{
			get
			{
				return _AddedByID;
			}
			set
			{
				_AddedByID = value;
			}
		}
	}
}
