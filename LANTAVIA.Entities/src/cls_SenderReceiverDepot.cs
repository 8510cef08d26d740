/*
 * Links one sender/receiver record to a depot and an area, with a distance and an IsDefault flag,
 * as plain get/set properties.
 */
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_SenderReceiverDepot
	{

		private long _ID;
		private long _SenderReceiverID;
		private long _DepotID;
		private long _AreaID;
		private double _Distance;
		/// <summary>
		/// IsDefault starts at YesNoType's default value, and nothing here stops several depots of
		/// one sender/receiver from being flagged as default.
		/// </summary>
		private YesNoType _IsDefault;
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

		public long SenderReceiverID
		{
			get
			{
				return _SenderReceiverID;
			}
			set
			{
				_SenderReceiverID = value;
			}
		}

		public long DepotID
		{
			get
			{
				return _DepotID;
			}
			set
			{
				_DepotID = value;
			}
		}

		public long AreaID
		{
			get
			{
				return _AreaID;
			}
			set
			{
				_AreaID = value;
			}
		}

		public double Distance
		{
			get
			{
				return _Distance;
			}
			set
			{
				_Distance = value;
			}
		}

		public YesNoType IsDefault
		{
			get
			{
				return _IsDefault;
			}
			set
			{
				_IsDefault = value;
			}
		}
	}
}
