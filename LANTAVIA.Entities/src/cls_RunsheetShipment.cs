/*
 * Holds one shipment on a load runsheet: load and unload volumes and a shipment number, plus a
 * second set of "_Original" values. The original fields are separate storage that the class never
 * fills from the current ones. They keep whatever was last assigned while LoadVolume, UnloadVolume
 * and ShipmentNo change.
 */
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_RunsheetShipment
	{

		private long _ID;
		private long _LoadRunsheetID;
		private double _LoadVolume;
		private double _UnloadVolume;
		/// <summary>
		/// Both shipment numbers start as empty strings rather than null.
		/// </summary>
		private string _ShipmentNo = "";
		private double __OriginalLoadVolume;
		private double __OriginalUnloadVolume;
		private string __OriginalShipmentNo = "";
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

		public long LoadRunsheetID
		{
			get
			{
				return _LoadRunsheetID;
			}
			set
			{
				_LoadRunsheetID = value;
			}
		}

		public double LoadVolume
		{
			get
			{
				return _LoadVolume;
			}
			set
			{
				_LoadVolume = value;
			}
		}

		public double UnloadVolume
		{
			get
			{
				return _UnloadVolume;
			}
			set
			{
				_UnloadVolume = value;
			}
		}

		public string ShipmentNo
		{
			get
			{
				return _ShipmentNo;
			}
			set
			{
				_ShipmentNo = value;
			}
		}

		public double _OriginalLoadVolume
		{
			get
			{
				return __OriginalLoadVolume;
			}
			set
			{
				__OriginalLoadVolume = value;
			}
		}

		public double _OriginalUnloadVolume
		{
			get
			{
				return __OriginalUnloadVolume;
			}
			set
			{
				__OriginalUnloadVolume = value;
			}
		}

		public string _OriginalShipmentNo
		{
			get
			{
				return __OriginalShipmentNo;
			}
			set
			{
				__OriginalShipmentNo = value;
			}
		}
	}
}
