/*
 * Holds one customer-level row beneath a postcode-to-delivery-area mapping, pointing back to it
 * through PostCodeToDeliveryAreaID and naming a customer group, a customer and a pickup/delivery
 * area. All members are plain get/set pairs with no checks. The parent ID, customer ID and group
 * ID can therefore be set in any combination, including all zero.
 */
using System;
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_PostCodeToDeliveryAreaCustomer
	{

		private long _ID;
		private long _PostCodeToDeliveryAreaID;
		private long _CustomerGroupID;
		private long _CustomerID;
		private long _PickupDeliveryAreaID;
		private DateTime _DateCreated;
		private long _CreatedByID;
		private DateTime _DateUpdated;
		private long _UpdatedByID;
		/// <summary>
		/// Customer and area codes and names start empty and are carried beside CustomerID and
		/// PickupDeliveryAreaID; nothing in this class keeps them in step with those IDs.
		/// </summary>
		private string __CustomerCode = "";
		private string __CustomerName = "";
		private string __AreaCode = "";
		private string __AreaDescription = "";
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

		public long PostCodeToDeliveryAreaID
		{
			get
			{
				return _PostCodeToDeliveryAreaID;
			}
			set
			{
				_PostCodeToDeliveryAreaID = value;
			}
		}

		public long CustomerGroupID
		{
			get
			{
				return _CustomerGroupID;
			}
			set
			{
				_CustomerGroupID = value;
			}
		}

		public long CustomerID
		{
			get
			{
				return _CustomerID;
			}
			set
			{
				_CustomerID = value;
			}
		}

		/// <summary>
		/// This area ID is stored independently of the parent mapping's own PickupDeliveryAreaID.
		/// </summary>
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

		public string _CustomerCode
		{
			get
			{
				return __CustomerCode;
			}
			set
			{
				__CustomerCode = value;
			}
		}

		public string _CustomerName
		{
			get
			{
				return __CustomerName;
			}
			set
			{
				__CustomerName = value;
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
	}
}
