/*
 * Holds one subcontractor zone with code, description, active state, transit days and audit
 * stamps, plus its zone lines in a list that starts empty. Adding a line does not set that line's
 * SubcontractorZoneID. SubcontractorCode is kept apart from SubcontractorID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_TMS_SubcontractorZone
	{

		private long _ID;
		private long _SubcontractorID;
		public string SubcontractorCode { get; set; } = "";
		public string Code { get; set; } = "";
		public string Description { get; set; } = "";
		public YesNoType Active { get; set; } = YesNoType.Yes;
		private long _CreatedByID;
		private DateTime _DateCreated;
		private long _UpdatedByID;
		private DateTime _DateUpdated;
		/// <summary>
		/// TransitDays is a decimal, so fractional values such as 1.5 can be stored.
		/// </summary>
		private decimal _TransitDays;
		public List<cls_TMS_SubcontractorZoneLine> Lines { get; set; } = new List<cls_TMS_SubcontractorZoneLine>();
		/// <summary>
		/// A plain flag defaulting to false; nothing in this class sets it when Lines changes.
		/// </summary>
		private bool __bSuburbListChanged;
		/// <summary>
		/// Import errors start null.
		/// </summary>
		private string __ImportErrors;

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

		public long SubcontractorID
		{
			get
			{
				return _SubcontractorID;
			}
			set
			{
				_SubcontractorID = value;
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

		public DateTime DateUpdated
		{
			get
			{
				return _DateUpdated;
			}
			set
			{
				_DateUpdated = value;
			}
		}

		public decimal TransitDays
		{
			get
			{
				return _TransitDays;
			}
			set
			{
				_TransitDays = value;
			}
		}

		public bool _bSuburbListChanged
		{
			get
			{
				return __bSuburbListChanged;
			}
			set
			{
				__bSuburbListChanged = value;
			}
		}

		public string _ImportErrors
		{
			get
			{
				return __ImportErrors;
			}
			set
			{
				__ImportErrors = value;
			}
		}
	}
}
