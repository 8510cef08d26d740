/*
 * Holds one subcontractor: a creditor link, an admin fee percentage, licence and vehicle details,
 * Connote numbering settings, label and API settings, and several YesNoType switches. Every member
 * is a plain get/set pair. Apart from empty strings, the only set defaults are Active = Yes,
 * ConnoteNumberLength = 8, ConnoteNumberStartAt = 1 and a new cls_Creditor. Nothing in this class
 * validates any setting or combines settings.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_TMS_Subcontractor
	{

		private long _ID;
		private long _CreditorID;
		/// <summary>
		/// AdminFeePercentage is a decimal with no range check, so a value such as 150 or -5 is
		/// stored as given.
		/// </summary>
		private decimal _AdminFeePercentage;
		/// <summary>
		/// Licence, the vehicle fields, WebAddress, ServiceCode, AccountNumber and TrackAndTraceURL
		/// have no initialiser and start null. The Connote prefix and suffix, label printer name
		/// and customer identifier start empty.
		/// </summary>
		private string _Licence;
		/// <summary>
		/// ExpiryDate defaults to DateTime.MinValue until set.
		/// </summary>
		private System.DateTime _ExpiryDate;
		private string _VehicleMake;
		private string _VehicleModel;
		/// <summary>
		/// VehicleYear is text, so any string, including one that is not a year, can be stored.
		/// </summary>
		private string _VehicleYear;
		private string _VehicleRegistration;
		private string _VehicleRadioSerialNo;
		private string _VehicleCom;
		private YesNoType _Active = YesNoType.Yes;
		/// <summary>
		/// A new cls_Creditor is created with each subcontractor. It is held separately from
		/// CreditorID, so replacing one does not update the other.
		/// </summary>
		private cls_Creditor _Creditor = new cls_Creditor();
		private YesNoType _Incorporated;
		private string _ConnotePrefix = "";
		private string _ConnoteSuffix = "";
		/// <summary>
		/// ConnoteNumberLength starts at 8 and ConnoteNumberStartAt at 1. Neither is checked, so a
		/// length of zero or a negative start is stored as given.
		/// </summary>
		private int _ConnoteNumberLength = 8;
		private long _ConnoteNumberStartAt = 1;
		private string _LabelPrinterName = "";
		/// <summary>
		/// CostCalculationMethodPID and ConsignmentLabelFormatID are stored IDs only; nothing in
		/// this class acts on them.
		/// </summary>
		private long _CostCalculationMethodPID;
		private string _WebAddress;
		private long _ConsignmentLabelFormatID;
		private YesNoType _RequiresFreightDimensions;
		private YesNoType _RequiresPackageWeight;
		/// <summary>
		/// ServiceCode and ServiceCodeID are separate fields; setting one leaves the other as it
		/// was.
		/// </summary>
		private string _ServiceCode;
		private YesNoType _PostagePaid;
		private long _ServiceCodeID;
		/// <summary>
		/// DoNotAutoPrintLabels and UseOwnLabels are independent flags, and both start at
		/// YesNoType's default value.
		/// </summary>
		private YesNoType _DoNotAutoPrintLabels;
		private YesNoType _ImportConsignmentCost;
		private YesNoType _UseOwnLabels;
		/// <summary>
		/// APITypeID is a plain ID that starts at zero.
		/// </summary>
		private long _APITypeID;
		private string _AccountNumber;
		private string _TrackAndTraceURL;
		private string __CustomerIdentifier = "";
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

		public long CreditorID
		{
			get
			{
				return _CreditorID;
			}
			set
			{
				_CreditorID = value;
			}
		}

		public decimal AdminFeePercentage
		{
			get
			{
				return _AdminFeePercentage;
			}
			set
			{
				_AdminFeePercentage = value;
			}
		}

		public string Licence
		{
			get
			{
				return _Licence;
			}
			set
			{
				_Licence = value;
			}
		}

		public System.DateTime ExpiryDate
		{
			get
			{
				return _ExpiryDate;
			}
			set
			{
				_ExpiryDate = value;
			}
		}

		public string VehicleMake
		{
			get
			{
				return _VehicleMake;
			}
			set
			{
				_VehicleMake = value;
			}
		}

		public string VehicleModel
		{
			get
			{
				return _VehicleModel;
			}
			set
			{
				_VehicleModel = value;
			}
		}

		public string VehicleYear
		{
			get
			{
				return _VehicleYear;
			}
			set
			{
				_VehicleYear = value;
			}
		}

		public string VehicleRegistration
		{
			get
			{
				return _VehicleRegistration;
			}
			set
			{
				_VehicleRegistration = value;
			}
		}

		public string VehicleRadioSerialNo
		{
			get
			{
				return _VehicleRadioSerialNo;
			}
			set
			{
				_VehicleRadioSerialNo = value;
			}
		}

		public string VehicleCom
		{
			get
			{
				return _VehicleCom;
			}
			set
			{
				_VehicleCom = value;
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

		public cls_Creditor Creditor
		{
			get
			{
				return _Creditor;
			}
			set
			{
				_Creditor = value;
			}
		}

		public YesNoType Incorporated
		{
			get
			{
				return _Incorporated;
			}
			set
			{
				_Incorporated = value;
			}
		}

		public string ConnotePrefix
		{
			get
			{
				return _ConnotePrefix;
			}
			set
			{
				_ConnotePrefix = value;
			}
		}

		public string ConnoteSuffix
		{
			get
			{
				return _ConnoteSuffix;
			}
			set
			{
				_ConnoteSuffix = value;
			}
		}

		public int ConnoteNumberLength
		{
			get
			{
				return _ConnoteNumberLength;
			}
			set
			{
				_ConnoteNumberLength = value;
			}
		}

		public long ConnoteNumberStartAt
		{
			get
			{
				return _ConnoteNumberStartAt;
			}
			set
			{
				_ConnoteNumberStartAt = value;
			}
		}

		public string LabelPrinterName
		{
			get
			{
				return _LabelPrinterName;
			}
			set
			{
				_LabelPrinterName = value;
			}
		}

		public long CostCalculationMethodPID
		{
			get
			{
				return _CostCalculationMethodPID;
			}
			set
			{
				_CostCalculationMethodPID = value;
			}
		}

		public string WebAddress
		{
			get
			{
				return _WebAddress;
			}
			set
			{
				_WebAddress = value;
			}
		}

		public long ConsignmentLabelFormatID
		{
			get
			{
				return _ConsignmentLabelFormatID;
			}
			set
			{
				_ConsignmentLabelFormatID = value;
			}
		}

		public YesNoType RequiresFreightDimensions
		{
			get
			{
				return _RequiresFreightDimensions;
			}
			set
			{
				_RequiresFreightDimensions = value;
			}
		}

		public YesNoType RequiresPackageWeight
		{
			get
			{
				return _RequiresPackageWeight;
			}
			set
			{
				_RequiresPackageWeight = value;
			}
		}

		public string ServiceCode
		{
			get
			{
				return _ServiceCode;
			}
			set
			{
				_ServiceCode = value;
			}
		}

		public YesNoType PostagePaid
		{
			get
			{
				return _PostagePaid;
			}
			set
			{
				_PostagePaid = value;
			}
		}

		public long ServiceCodeID
		{
			get
			{
				return _ServiceCodeID;
			}
			set
			{
				_ServiceCodeID = value;
			}
		}

		public YesNoType DoNotAutoPrintLabels
		{
			get
			{
				return _DoNotAutoPrintLabels;
			}
			set
			{
				_DoNotAutoPrintLabels = value;
			}
		}

		public YesNoType ImportConsignmentCost
		{
			get
			{
				return _ImportConsignmentCost;
			}
			set
			{
				_ImportConsignmentCost = value;
			}
		}

		public YesNoType UseOwnLabels
		{
			get
			{
				return _UseOwnLabels;
			}
			set
			{
				_UseOwnLabels = value;
			}
		}

		public long APITypeID
		{
			get
			{
				return _APITypeID;
			}
			set
			{
				_APITypeID = value;
			}
		}

		public string AccountNumber
		{
			get
			{
				return _AccountNumber;
			}
			set
			{
				_AccountNumber = value;
			}
		}

		public string TrackAndTraceURL
		{
			get
			{
				return _TrackAndTraceURL;
			}
			set
			{
				_TrackAndTraceURL = value;
			}
		}

		public string _CustomerIdentifier
		{
			get
			{
				return __CustomerIdentifier;
			}
			set
			{
				__CustomerIdentifier = value;
			}
		}
	}
}
