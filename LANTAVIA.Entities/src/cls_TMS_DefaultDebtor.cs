/*
 * Holds a default debtor for a sender and receiver pair, with a reciprocal flag, active state,
 * entry and update stamps, and sender, receiver and debtor codes. The class derives from cls_Sync,
 * and its Table attribute sets IsSync to false. Every property up to LastUserID carries a Field
 * attribute with Sync = false, and the three code properties carry none. The accessors are plain
 * and do no validation.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	[cls_Sync.Table("TMS_DefaultDebtor", IsSync = false, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_TMS_DefaultDebtor : cls_Sync
	{

		private long _ID;
		private long _SenderID;
		private long _ReceiverID;
		/// <summary>
		/// ReciprocalFlag is an int rather than YesNoType, so any integer can be stored; it starts
		/// at zero.
		/// </summary>
		private int _ReciprocalFlag;
		private long _DebtorID;
		private YesNoType _Active = YesNoType.Yes;
		private DateTime _EnteredDate;
		/// <summary>
		/// EnteredByID and LastUserID are ints, while the record's other IDs are longs.
		/// </summary>
		private int _EnteredByID;
		private DateTime _LastUpdated;
		private int _LastUserID;
		/// <summary>
		/// The code strings start null, not empty, so callers reading them before assignment must
		/// allow for null.
		/// </summary>
		private string __SenderCode;
		private string __ReceiverCode;
		private string __DebtorCode;
		[cls_Sync.Field(Sync = false)]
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

		[cls_Sync.Field(Sync = false)]
		public long SenderID
		{
			get
			{
				return _SenderID;
			}
			set
			{
				_SenderID = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public long ReceiverID
		{
			get
			{
				return _ReceiverID;
			}
			set
			{
				_ReceiverID = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public int ReciprocalFlag
		{
			get
			{
				return _ReciprocalFlag;
			}
			set
			{
				_ReciprocalFlag = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public long DebtorID
		{
			get
			{
				return _DebtorID;
			}
			set
			{
				_DebtorID = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public YesNoType Active
		{
			get
			{
				return _Active;
			}
			set
			{
				_Active = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public DateTime EnteredDate
		{
			get
			{
				return _EnteredDate;
			}
			set
			{
				_EnteredDate = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public int EnteredByID
		{
			get
			{
				return _EnteredByID;
			}
			set
			{
				_EnteredByID = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public DateTime LastUpdated
		{
			get
			{
				return _LastUpdated;
			}
			set
			{
				_LastUpdated = value;
			}
		}

		[cls_Sync.Field(Sync = false)]
		public int LastUserID
		{
			get
			{
				return _LastUserID;
			}
			set
			{
				_LastUserID = value;
			}
		}

		public string _SenderCode
		{
			get
			{
				return __SenderCode;
			}
			set
			{
				__SenderCode = value;
			}
		}

		public string _ReceiverCode
		{
			get
			{
				return __ReceiverCode;
			}
			set
			{
				__ReceiverCode = value;
			}
		}

		public string _DebtorCode
		{
			get
			{
				return __DebtorCode;
			}
			set
			{
				__DebtorCode = value;
			}
		}
	}
}
