/*
 * Holds one planning row for a consignment at a location, named by a location reference type ID
 * and a location reference ID, with status, item line and transport package IDs. Four int flags
 * record proposed and actual movement in and out, and two dates record the last movement and the
 * actual arrival. All members are plain get/set pairs, so no flag or date is set from another.
 */
using System;

namespace LANTAVIA.Entities
{
	public class cls_TMS_ConsignmentPlanning
	{

		private long _ID;
		private long _ConsignmentID;
		private long _StatusID;
		private long _LocationReferenceTypeID;
		private long _LocationReferenceID;
		/// <summary>
		/// The In/Out flags are ints, not bools, so any integer can be stored; all start at zero.
		/// </summary>
		private int _InProposedFlag;
		private int _OutProposedFlag;
		private int _InActualFlag;
		private int _OutActualFlag;
		/// <summary>
		/// Both dates default to DateTime.MinValue until set.
		/// </summary>
		private System.DateTime _LastMovementDate;
		private long _CNItemLineID;
		/// <summary>
		/// This string starts null, unlike the same-named member on cls_TMS_Tracking, which starts
		/// empty.
		/// </summary>
		private string __SQL_ConsignmentID;
		private System.DateTime _ActualArrivalTime;
		private long _TransportPackageID;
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

		public long StatusID
		{
			get
			{
				return _StatusID;
			}
			set
			{
				_StatusID = value;
			}
		}

		public long LocationReferenceTypeID
		{
			get
			{
				return _LocationReferenceTypeID;
			}
			set
			{
				_LocationReferenceTypeID = value;
			}
		}

		public long LocationReferenceID
		{
			get
			{
				return _LocationReferenceID;
			}
			set
			{
				_LocationReferenceID = value;
			}
		}

		public int InProposedFlag
		{
			get
			{
				return _InProposedFlag;
			}
			set
			{
				_InProposedFlag = value;
			}
		}

		public int OutProposedFlag
		{
			get
			{
				return _OutProposedFlag;
			}
			set
			{
				_OutProposedFlag = value;
			}
		}

		public int InActualFlag
		{
			get
			{
				return _InActualFlag;
			}
			set
			{
				_InActualFlag = value;
			}
		}

		public int OutActualFlag
		{
			get
			{
				return _OutActualFlag;
			}
			set
			{
				_OutActualFlag = value;
			}
		}

		public System.DateTime LastMovementDate
		{
			get
			{
				return _LastMovementDate;
			}
			set
			{
				_LastMovementDate = value;
			}
		}

		public long CNItemLineID
		{
			get
			{
				return _CNItemLineID;
			}
			set
			{
				_CNItemLineID = value;
			}
		}

		public string _SQL_ConsignmentID
		{
			get
			{
				return __SQL_ConsignmentID;
			}
			set
			{
				__SQL_ConsignmentID = value;
			}
		}

		public System.DateTime ActualArrivalTime
		{
			get
			{
				return _ActualArrivalTime;
			}
			set
			{
				_ActualArrivalTime = value;
			}
		}

		public long TransportPackageID
		{
			get
			{
				return _TransportPackageID;
			}
			set
			{
				_TransportPackageID = value;
			}
		}
	}
}
