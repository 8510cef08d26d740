/*
 * Holds one standard distance between two location IDs for a supplier and a type ID, as plain
 * get/set properties.
 */
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_RunsheetStandardKM
	{

		private long _ID;
		private long _SupplierID;
		private long _TypeID;
		private long _LocationFromID;
		private long _LocationToID;
		/// <summary>
		/// Distance is a double; nothing checks its sign or that LocationFromID differs from
		/// LocationToID.
		/// </summary>
		private double _Distance;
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

		public long SupplierID
		{
			get
			{
				return _SupplierID;
			}
			set
			{
				_SupplierID = value;
			}
		}

		public long TypeID
		{
			get
			{
				return _TypeID;
			}
			set
			{
				_TypeID = value;
			}
		}

		public long LocationFromID
		{
			get
			{
				return _LocationFromID;
			}
			set
			{
				_LocationFromID = value;
			}
		}

		public long LocationToID
		{
			get
			{
				return _LocationToID;
			}
			set
			{
				_LocationToID = value;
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
	}
}
