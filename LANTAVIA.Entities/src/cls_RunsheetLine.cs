/*
 * Holds one line of a runsheet: a stop tied to a consignment line and a customer. It records
 * arrival, contact, unloading and departure times, odometer and kilometre readings, GPS
 * counterparts of those readings, load and return volumes, and lookup codes. Every member is a
 * plain get/set pair over its own field, and no member computes one value from another. Durations,
 * distances and GPS figures therefore hold only what a caller assigns, and manual and GPS readings
 * sit side by side without one overriding the other.
 */
using System;
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_RunsheetLine
	{

		private long _ID;
		private long _RunsheetID;
		/// <summary>
		/// ReturnVolume is an int while LoadVolume is a double, so only whole return volumes can be
		/// stored.
		/// </summary>
		private int _ReturnVolume;
		private long _ReturnReasonID;
		/// <summary>
		/// Odometer readings are ints, while ArrivalKM and DepartKM are doubles and StdArriveKM and
		/// StdDepartKM are longs; none of these is derived from another here.
		/// </summary>
		private int _OdoAtCustomer;
		private int _OdoFromCustomer;
		/// <summary>
		/// The six time stamps of a stop are independent DateTime values defaulting to
		/// DateTime.MinValue; nothing checks that arrival, contact, unloading and departure come in
		/// order.
		/// </summary>
		private DateTime _ArriveTime;
		private DateTime _ContactBeforeTime;
		private DateTime _StartUnloadingTime;
		private DateTime _EndUnloadingTime;
		private DateTime _ContactAfterTime;
		private DateTime _DepartTime;
		/// <summary>
		/// Distance is a whole number and is not computed from the odometer fields: OdoAtCustomer
		/// 1200 and OdoFromCustomer 1250 leave Distance at whatever was assigned, not 50.
		/// </summary>
		private int _Distance;
		/// <summary>
		/// ConsignmentLineID and ConsignmentID are stored separately, so they agree only if the
		/// caller keeps them consistent.
		/// </summary>
		private long _ConsignmentLineID;
		private long _ConsignmentID;
		private long _ProductTypeID;
		private double _ArrivalKM;
		private double _DepartKM;
		private long _StdArriveKM;
		private long _StdDepartKM;
		/// <summary>
		/// The GPS fields mirror the manual arrival and departure readings, with KM values held as
		/// doubles; all default to zero or DateTime.MinValue.
		/// </summary>
		private DateTime _GPSArrivalTime;
		private double _GPSArrivalKM;
		private DateTime _GPSDepartTime;
		private double _GPSDepartKM;
		private DateTime _ArriveNextCustomer;
		private int _ArriveNextCustomerOdo;
		private int _KMFromCustomer;
		private DateTime _GPSArriveNextCustomer;
		/// <summary>
		/// Plain flag stored on the line itself; setting it to true removes nothing, and it
		/// defaults to false.
		/// </summary>
		private bool __IsDeleted;
		private double _LoadVolume;
		private string _ShipmentNo = "";
		/// <summary>
		/// Durations are held as strings, not TimeSpan values, and are not derived from the
		/// DateTime fields. Any text is accepted, so code reading them must parse them.
		/// </summary>
		private string _TimeToCust = "";
		private string _UnloadWaitTime = "";
		private string _TimeFromCustomer = "";
		private string _GPSTimeToCust = "";
		private string _GPSUnloadWaitTime = "";
		private string _GPSTimeFromCustomer = "";
		/// <summary>
		/// CommodityID and FreightTypeID are independent IDs that start at zero.
		/// </summary>
		private long _CommodityID;
		private long _FreightTypeID;
		/// <summary>
		/// Product type, return reason and customer codes and names start empty and are kept beside
		/// their IDs without being looked up here.
		/// </summary>
		private string __ProductTypeCode = "";
		private string __ProductTypeDescription = "";
		private string __ReturnReasonCode = "";
		private string __ReturnReasonDesc = "";
		private string __CustomerCode = "";
		private string __CustomerName = "";
		private long _CustomerID;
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

		public long RunsheetID
		{
			get
			{
				return _RunsheetID;
			}
			set
			{
				_RunsheetID = value;
			}
		}

		public int ReturnVolume
		{
			get
			{
				return _ReturnVolume;
			}
			set
			{
				_ReturnVolume = value;
			}
		}

		public long ReturnReasonID
		{
			get
			{
				return _ReturnReasonID;
			}
			set
			{
				_ReturnReasonID = value;
			}
		}

		public int OdoAtCustomer
		{
			get
			{
				return _OdoAtCustomer;
			}
			set
			{
				_OdoAtCustomer = value;
			}
		}

		public int OdoFromCustomer
		{
			get
			{
				return _OdoFromCustomer;
			}
			set
			{
				_OdoFromCustomer = value;
			}
		}

		public DateTime ArriveTime
		{
			get
			{
				return _ArriveTime;
			}
			set
			{
				_ArriveTime = value;
			}
		}

		public DateTime ContactBeforeTime
		{
			get
			{
				return _ContactBeforeTime;
			}
			set
			{
				_ContactBeforeTime = value;
			}
		}

		public DateTime StartUnloadingTime
		{
			get
			{
				return _StartUnloadingTime;
			}
			set
			{
				_StartUnloadingTime = value;
			}
		}

		public DateTime EndUnloadingTime
		{
			get
			{
				return _EndUnloadingTime;
			}
			set
			{
				_EndUnloadingTime = value;
			}
		}

		public DateTime ContactAfterTime
		{
			get
			{
				return _ContactAfterTime;
			}
			set
			{
				_ContactAfterTime = value;
			}
		}

		public DateTime DepartTime
		{
			get
			{
				return _DepartTime;
			}
			set
			{
				_DepartTime = value;
			}
		}

		public int Distance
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

		public long ConsignmentLineID
		{
			get
			{
				return _ConsignmentLineID;
			}
			set
			{
				_ConsignmentLineID = value;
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

		public long ProductTypeID
		{
			get
			{
				return _ProductTypeID;
			}
			set
			{
				_ProductTypeID = value;
			}
		}

		public double ArrivalKM
		{
			get
			{
				return _ArrivalKM;
			}
			set
			{
				_ArrivalKM = value;
			}
		}

		public double DepartKM
		{
			get
			{
				return _DepartKM;
			}
			set
			{
				_DepartKM = value;
			}
		}

		public long StdArriveKM
		{
			get
			{
				return _StdArriveKM;
			}
			set
			{
				_StdArriveKM = value;
			}
		}

		public long StdDepartKM
		{
			get
			{
				return _StdDepartKM;
			}
			set
			{
				_StdDepartKM = value;
			}
		}

		public DateTime GPSArrivalTime
		{
			get
			{
				return _GPSArrivalTime;
			}
			set
			{
				_GPSArrivalTime = value;
			}
		}

		public double GPSArrivalKM
		{
			get
			{
				return _GPSArrivalKM;
			}
			set
			{
				_GPSArrivalKM = value;
			}
		}

		public DateTime GPSDepartTime
		{
			get
			{
				return _GPSDepartTime;
			}
			set
			{
				_GPSDepartTime = value;
			}
		}

		public double GPSDepartKM
		{
			get
			{
				return _GPSDepartKM;
			}
			set
			{
				_GPSDepartKM = value;
			}
		}

		public DateTime ArriveNextCustomer
		{
			get
			{
				return _ArriveNextCustomer;
			}
			set
			{
				_ArriveNextCustomer = value;
			}
		}

		public int ArriveNextCustomerOdo
		{
			get
			{
				return _ArriveNextCustomerOdo;
			}
			set
			{
				_ArriveNextCustomerOdo = value;
			}
		}

		public int KMFromCustomer
		{
			get
			{
				return _KMFromCustomer;
			}
			set
			{
				_KMFromCustomer = value;
			}
		}

		public DateTime GPSArriveNextCustomer
		{
			get
			{
				return _GPSArriveNextCustomer;
			}
			set
			{
				_GPSArriveNextCustomer = value;
			}
		}

		public bool _IsDeleted
		{
			get
			{
				return __IsDeleted;
			}
			set
			{
				__IsDeleted = value;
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

		public string TimeToCust
		{
			get
			{
				return _TimeToCust;
			}
			set
			{
				_TimeToCust = value;
			}
		}

		public string UnloadWaitTime
		{
			get
			{
				return _UnloadWaitTime;
			}
			set
			{
				_UnloadWaitTime = value;
			}
		}

		public string TimeFromCustomer
		{
			get
			{
				return _TimeFromCustomer;
			}
			set
			{
				_TimeFromCustomer = value;
			}
		}

		public string GPSTimeToCust
		{
			get
			{
				return _GPSTimeToCust;
			}
			set
			{
				_GPSTimeToCust = value;
			}
		}

		public string GPSUnloadWaitTime
		{
			get
			{
				return _GPSUnloadWaitTime;
			}
			set
			{
				_GPSUnloadWaitTime = value;
			}
		}

		public string GPSTimeFromCustomer
		{
			get
			{
				return _GPSTimeFromCustomer;
			}
			set
			{
				_GPSTimeFromCustomer = value;
			}
		}

		public long CommodityID
		{
			get
			{
				return _CommodityID;
			}
			set
			{
				_CommodityID = value;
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

		public string _ProductTypeCode
		{
			get
			{
				return __ProductTypeCode;
			}
			set
			{
				__ProductTypeCode = value;
			}
		}

		public string _ProductTypeDescription
		{
			get
			{
				return __ProductTypeDescription;
			}
			set
			{
				__ProductTypeDescription = value;
			}
		}

		public string _ReturnReasonCode
		{
			get
			{
				return __ReturnReasonCode;
			}
			set
			{
				__ReturnReasonCode = value;
			}
		}

		public string _ReturnReasonDesc
		{
			get
			{
				return __ReturnReasonDesc;
			}
			set
			{
				__ReturnReasonDesc = value;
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

		/// <summary>
		/// CustomerID is declared last but is an ordinary field like the others; nothing links it
		/// to _CustomerCode or _CustomerName.
		/// </summary>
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
	}
}
