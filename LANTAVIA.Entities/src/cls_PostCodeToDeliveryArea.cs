/*
 * Maps one suburb and postcode to a pickup/delivery area and carries a list of customer-level rows
 * for the same mapping. Properties are plain accessors. The area code, description and
 * debtor-override flag sit beside the IDs without being computed from them.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;
using System.Collections.Generic;

namespace LANTAVIA.Entities
{
	public class cls_PostCodeToDeliveryArea
	{

		private long _ID;
		private string _Suburb = "";
		private string _PostCode = "";
		private long _PickupDeliveryAreaID;
		/// <summary>
		/// New mappings start active; the created and updated stamps start at DateTime.MinValue,
		/// with zero user IDs, until a caller sets them.
		/// </summary>
		private YesNoType _Active = YesNoType.Yes;
		private DateTime _DateCreated;
		private long _CreatedByID;
		private DateTime _DateUpdated;
		private long _UpdatedByID;
		/// <summary>
		/// Starts as an empty list so callers can add rows straight away. The setter accepts any
		/// list, including null, and adding a row does not set that row's PostCodeToDeliveryAreaID.
		/// </summary>
		private List<cls_PostCodeToDeliveryAreaCustomer> __lstPostCodeToDeliveryAreaCustomer = new List<cls_PostCodeToDeliveryAreaCustomer>();
		private string __AreaCode = "";
		private string __AreaDescription = "";
		/// <summary>
		/// Plain flag with no logic behind it in this class; it defaults to false.
		/// </summary>
		private bool __IsDebtorOverride;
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

		public string Suburb
		{
			get
			{
				return _Suburb;
			}
			set
			{
				_Suburb = value;
			}
		}

		public string PostCode
		{
			get
			{
				return _PostCode;
			}
			set
			{
				_PostCode = value;
			}
		}

		public long PickupDeliveryAreaID
		{
			get
			{
				return _PickupDeliveryAreaID;
			}
			set
			{
				_PickupDeliveryAreaID = value;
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

		public List<cls_PostCodeToDeliveryAreaCustomer> lstPostCodeToDeliveryAreaCustomer
		{
			get
			{
				return __lstPostCodeToDeliveryAreaCustomer;
			}
			set
			{
				__lstPostCodeToDeliveryAreaCustomer = value;
			}
		}

		public string _AreaCode
		{
			get
			{
				return __AreaCode;
			}
			set
			{
				__AreaCode = value;
			}
		}

		public string _AreaDescription
		{
			get
			{
				return __AreaDescription;
			}
			set
			{
				__AreaDescription = value;
			}
		}

		public bool _IsDebtorOverride
		{
			get
			{
				return __IsDebtorOverride;
			}
			set
			{
				__IsDebtorOverride = value;
			}
		}
	}
}
