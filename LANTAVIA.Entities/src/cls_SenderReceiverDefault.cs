/*
 * Holds the default settings for one sender and receiver pair with a debtor. These are the apply
 * and do-not-apply pairs for ConMinimum and HandUnload, mandatory weight and cubic flags,
 * ConsolidateInwardConsignments and audit stamps. Members are plain accessors with no logic, so
 * nothing here stops both flags of a pair from being set to the same value. Clone gives callers a
 * member-wise copy through ICloneable.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_SenderReceiverDefault : ICloneable
	{

		private long _ID;
		private long _SenderID;
		private long _ReceiverID;
		private long _DebtorID;
		/// <summary>
		/// MandatoryWeightFlag is a public field, not a property, unlike the other flags.
		/// </summary>
		public YesNoType MandatoryWeightFlag;
		/// <summary>
		/// New defaults start active; the other flags start at YesNoType's default value.
		/// </summary>
		private YesNoType _Active = YesNoType.Yes;
		private YesNoType _ApplyConMinimumFlag;
		private YesNoType _DoNotApplyConMinimumFlag;
		private YesNoType _ApplyHandUnloadFlag;
		private YesNoType _DoNotApplyHandUnloadFlag;
		private YesNoType _MandatoryCubicFlag;
		private YesNoType _ConsolidateInwardConsignments;
		private long _CreatedByID;
		private DateTime _LastUpdated;
		private long _UpdatedByID;
		private DateTime _DateCreated;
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

		public YesNoType ApplyConMinimumFlag
		{
			get
			{
				return _ApplyConMinimumFlag;
			}
			set
			{
				_ApplyConMinimumFlag = value;
			}
		}

		public YesNoType DoNotApplyConMinimumFlag
		{
			get
			{
				return _DoNotApplyConMinimumFlag;
			}
			set
			{
				_DoNotApplyConMinimumFlag = value;
			}
		}

		public YesNoType ApplyHandUnloadFlag
		{
			get
			{
				return _ApplyHandUnloadFlag;
			}
			set
			{
				_ApplyHandUnloadFlag = value;
			}
		}

		public YesNoType DoNotApplyHandUnloadFlag
		{
			get
			{
				return _DoNotApplyHandUnloadFlag;
			}
			set
			{
				_DoNotApplyHandUnloadFlag = value;
			}
		}

		public YesNoType MandatoryCubicFlag
		{
			get
			{
				return _MandatoryCubicFlag;
			}
			set
			{
				_MandatoryCubicFlag = value;
			}
		}

		public YesNoType ConsolidateInwardConsignments
		{
			get
			{
				return _ConsolidateInwardConsignments;
			}
			set
			{
				_ConsolidateInwardConsignments = value;
			}
		}

		public DateTime DateCreated
		{
			get
			{
				return _DateCreated;
			}
			set
			{
				_DateCreated = value;
			}
		}

		public long CreatedByID
		{
			get
			{
				return _CreatedByID;
			}
			set
			{
				_CreatedByID = value;
			}
		}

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

		public long UpdatedByID
		{
			get
			{
				return _UpdatedByID;
			}
			set
			{
				_UpdatedByID = value;
			}
		}

		/// <summary>
		/// Returns an object that the caller must cast back to cls_SenderReceiverDefault. The copy
		/// is member-wise, so changing a property on it does not touch the original's fields.
		/// </summary>
		public object Clone()
		{
			return this.MemberwiseClone();
		}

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
	}
}
