/*
 * Holds one open-times entry for a sender/receiver record: a start day and time and an end day and
 * time, plus day codes. Each day is kept both as an int enum value and as a long ID. The
 * properties are plain get/set pairs, so nothing checks that the start falls before the end or
 * that a day's enum value, ID and code agree.
 */
using System;
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_OpenTimes
	{

		private long _ID;
		private int _Type;
		private long _SenderReceiverID;
		private string _Description = "";
		private int _StartDayEnum;
		/// <summary>
		/// StartTime and EndTime are full DateTime values that default to DateTime.MinValue; only
		/// the day fields say which day applies.
		/// </summary>
		private DateTime _StartTime;
		private long _StartDayID;
		private int _EndDayEnum;
		private DateTime _EndTime;
		private long _EndDayID;
		/// <summary>
		/// Day codes start empty and are not derived from StartDayID or EndDayID.
		/// </summary>
		private string __StartDayCode = "";
		private string __EndDayCode = "";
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

		public int Type
		{
			get
			{
				return _Type;
			}
			set
			{
				_Type = value;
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

		public string Description
		{
			get
			{
				return _Description;
			}
			set
			{
				_Description = value;
			}
		}

		public int StartDayEnum
		{
			get
			{
				return _StartDayEnum;
			}
			set
			{
				_StartDayEnum = value;
			}
		}

		public DateTime StartTime
		{
			get
			{
				return _StartTime;
			}
			set
			{
				_StartTime = value;
			}
		}

		public long StartDayID
		{
			get
			{
				return _StartDayID;
			}
			set
			{
				_StartDayID = value;
			}
		}

		public int EndDayEnum
		{
			get
			{
				return _EndDayEnum;
			}
			set
			{
				_EndDayEnum = value;
			}
		}

		public DateTime EndTime
		{
			get
			{
				return _EndTime;
			}
			set
			{
				_EndTime = value;
			}
		}

		public long EndDayID
		{
			get
			{
				return _EndDayID;
			}
			set
			{
				_EndDayID = value;
			}
		}

		public string _StartDayCode
		{
			get
			{
				return __StartDayCode;
			}
			set
			{
				__StartDayCode = value;
			}
		}

		public string _EndDayCode
		{
			get
			{
				return __EndDayCode;
			}
			set
			{
				__EndDayCode = value;
			}
		}
	}
}
