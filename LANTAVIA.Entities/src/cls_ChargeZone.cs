/*
 * Holds one charge-zone record as plain state: depot, delivery-zone and area IDs for both ends of
 * a lane, plus transport mode, freight type, debtor, transit days and text fields. Every property
 * is a direct get/set over its own private field with no validation and no link between members.
 * An ID and its matching code or description therefore agree only if the caller sets both.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_ChargeZone
	{

		private long _ID;
		private long _FromDepotID;
		private long _ToDepotID;
		private long _FromDeliveryZoneID;
		private long _ToDeliveryZoneID;
		private DateTime _LastUpdated;
		/// <summary>
		/// New zones start active; every other numeric field starts at zero and the date at
		/// DateTime.MinValue.
		/// </summary>
		private YesNoType _Active = YesNoType.Yes;
		private long _TransportModeID;
		private int _TransitDays;
		private long _FreightTypeID;
		private long _DebtorID;
		private long m_FromAreaID;
		private long m_ToAreaID;
		/// <summary>
		/// Text fields start as empty strings, so reading them before assignment yields "" rather
		/// than null.
		/// </summary>
		private string _Code = "";
		private string _Description = "";
		private string __FromDepotCode = "";
		private string __FromDepotDesc = "";
		private string __ToDepotCode = "";
		private string __ToDepotDesc = "";
		/// <summary>
		/// These two fields are storage separate from m_FromAreaID and m_ToAreaID: FromAreaID and
		/// _FromAreaID are different properties, and writing one leaves the other unchanged.
		/// </summary>
		private long __FromAreaID;
		private long __ToAreaID;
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

		public long FromDepotID
		{
			get
			{
				return _FromDepotID;
			}
			set
			{
				_FromDepotID = value;
			}
		}

		public long ToDepotID
		{
			get
			{
				return _ToDepotID;
			}
			set
			{
				_ToDepotID = value;
			}
		}

		public long FromDeliveryZoneID
		{
			get
			{
				return _FromDeliveryZoneID;
			}
			set
			{
				_FromDeliveryZoneID = value;
			}
		}

		public long ToDeliveryZoneID
		{
			get
			{
				return _ToDeliveryZoneID;
			}
			set
			{
				_ToDeliveryZoneID = value;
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

		public long TransportModeID
		{
			get
			{
				return _TransportModeID;
			}
			set
			{
				_TransportModeID = value;
			}
		}

		/// <summary>
		/// TransitDays is an int here, so fractional days cannot be stored, unlike the decimal
		/// TransitDays on cls_TMS_SubcontractorZone.
		/// </summary>
		public int TransitDays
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

		public long FreightTypeID
		{
			get
			{
				return _FreightTypeID;
			}
			set
			{
				_FreightTypeID = value;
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

		public long FromAreaID
		{
			get
			{
				return m_FromAreaID;
			}
			set
			{
				m_FromAreaID = value;
			}
		}

		public long ToAreaID
		{
			get
			{
				return m_ToAreaID;
			}
			set
			{
				m_ToAreaID = value;
			}
		}

		public string Code
		{
			get
			{
				return _Code;
			}
			set
			{
				_Code = value;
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

		/// <summary>
		/// The underscore-prefixed properties carry depot codes and descriptions beside FromDepotID
		/// and ToDepotID; changing an ID does not refresh them.
		/// </summary>
		public string _FromDepotCode
		{
			get
			{
				return __FromDepotCode;
			}
			set
			{
				__FromDepotCode = value;
			}
		}

		public string _FromDepotDesc
		{
			get
			{
				return __FromDepotDesc;
			}
			set
			{
				__FromDepotDesc = value;
			}
		}

		public string _ToDepotCode
		{
			get
			{
				return __ToDepotCode;
			}
			set
			{
				__ToDepotCode = value;
			}
		}

		public string _ToDepotDesc
		{
			get
			{
				return __ToDepotDesc;
			}
			set
			{
				__ToDepotDesc = value;
			}
		}

		public long _FromAreaID
		{
			get
			{
				return __FromAreaID;
			}
			set
			{
				__FromAreaID = value;
			}
		}

		public long _ToAreaID
		{
			get
			{
				return __ToAreaID;
			}
			set
			{
				__ToAreaID = value;
			}
		}
	}
}
