/*
 * Holds one depot: code, name, contact details, branch, address, time zone, RMWarehouseID,
 * user-defined text, and a virtual-depot flag with a controlling depot ID. The constructor fills
 * the telephone and email arrays with empty arrays, and the address starts as a new object, so a
 * fresh depot has no null reference members. The other members are plain accessors. AddressID and
 * Address, or BranchID and the branch code and name, therefore agree only when a caller sets both.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_TMS_Depot
	{

		private long _ID;
		private string _Code = "";
		private string _Name = "";
		private long _AddressID;
		private string _ContactPerson = "";
		/// <summary>
		/// These arrays have no initialiser; the constructor sets them through the Telephone and
		/// Email properties.
		/// </summary>
		private cls_Telephone[] _Telephone;
		private cls_Email[] _Email;
		/// <summary>
		/// New depots start active.
		/// </summary>
		private YesNoType _Active = YesNoType.Yes;
		private long _BranchID;
		private string __BranchCode = "";
		private string __BranchName = "";
		private DateTime _LastUpdated;
		private string _Notes = "";
		private string _UserDef1 = "";
		private string _UserDef2 = "";
		private string _UserDef3 = "";
		private string _UserDef4 = "";
		private long _RMWarehouseID;
		private long _TimeZoneID;
		private cls_Address _Address = new cls_Address();
		/// <summary>
		/// VirtualDepot and ControllingDepotID are independent: nothing requires a controlling
		/// depot when VirtualDepot is set, or clears it otherwise.
		/// </summary>
		private YesNoType _VirtualDepot;
		private long _ControllingDepotID;

		/// <summary>
		/// Empty arrays let callers read Length or loop without a null check, though the setters
		/// still accept null later.
		/// </summary>
		public cls_TMS_Depot()
		{
			Telephone = new cls_Telephone[0];
			Email = new cls_Email[0];
		}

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

		public string Name
		{
			get
			{
				return _Name;
			}
			set
			{
				_Name = value;
			}
		}

		public long AddressID
		{
			get
			{
				return _AddressID;
			}
			set
			{
				_AddressID = value;
			}
		}

		public string ContactPerson
		{
			get
			{
				return _ContactPerson;
			}
			set
			{
				_ContactPerson = value;
			}
		}

		public cls_Telephone[] Telephone
		{
			get
			{
				return _Telephone;
			}
			set
			{
				_Telephone = value;
			}
		}

		public cls_Email[] Email
		{
			get
			{
				return _Email;
			}
			set
			{
				_Email = value;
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

		public long BranchID
		{
			get
			{
				return _BranchID;
			}
			set
			{
				_BranchID = value;
			}
		}

		public string _BranchCode
		{
			get
			{
				return __BranchCode;
			}
			set
			{
				__BranchCode = value;
			}
		}

		public string _BranchName
		{
			get
			{
				return __BranchName;
			}
			set
			{
				__BranchName = value;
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

		public string Notes
		{
			get
			{
				return _Notes;
			}
			set
			{
				_Notes = value;
			}
		}

		public string UserDef1
		{
			get
			{
				return _UserDef1;
			}
			set
			{
				_UserDef1 = value;
			}
		}

		public string UserDef2
		{
			get
			{
				return _UserDef2;
			}
			set
			{
				_UserDef2 = value;
			}
		}

		public string UserDef3
		{
			get
			{
				return _UserDef3;
			}
			set
			{
				_UserDef3 = value;
			}
		}

		public string UserDef4
		{
			get
			{
				return _UserDef4;
			}
			set
			{
				_UserDef4 = value;
			}
		}

		public long RMWarehouseID
		{
			get
			{
				return _RMWarehouseID;
			}
			set
			{
				_RMWarehouseID = value;
			}
		}

		public long TimeZoneID
		{
			get
			{
				return _TimeZoneID;
			}
			set
			{
				_TimeZoneID = value;
			}
		}

		/// <summary>
		/// Assigning Address swaps the whole object and does not update AddressID.
		/// </summary>
		public cls_Address Address
		{
			get
			{
				return _Address;
			}
			set
			{
				_Address = value;
			}
		}

		public YesNoType VirtualDepot
		{
			get
			{
				return _VirtualDepot;
			}
			set
			{
				_VirtualDepot = value;
			}
		}

		public long ControllingDepotID
		{
			get
			{
				return _ControllingDepotID;
			}
			set
			{
				_ControllingDepotID = value;
			}
		}
	}
}
