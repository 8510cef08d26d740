/*
 * Holds one tracking record for a consignment line at a location, named by a location reference
 * type ID and a location reference ID. Records chain to their neighbours through PrevTrackingID
 * and NextTrackingID, which are plain long IDs, so nothing here keeps the two ends of a link
 * consistent. Twenty doubles record proposed and actual quantities, in and out, for items,
 * pallets, pallet spaces, weight and cubic. Status, manifest and depot details sit alongside them.
 * Every member is a plain get/set pair, so no figure is derived from another.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_TMS_Tracking
	{

		private long _ID;
		private long _ConsignmentID;
		private long _ConsignmentLineID;
		/// <summary>
		/// Setting NextTrackingID on one record does not set PrevTrackingID on the other, so a
		/// caller relinking records must update both.
		/// </summary>
		private long _PrevTrackingID;
		private long _NextTrackingID;
		private long _LocationReferenceTypeID;
		private long _LocationReferenceID;
		/// <summary>
		/// Proposed and actual figures are independent: ItemsInProposed 10 with ItemsInActual 8
		/// keeps both values, and no difference or total is computed here.
		/// </summary>
		private double _ItemsInProposed;
		private double _ItemsOutProposed;
		private double _PalletsInProposed;
		private double _PalletsOutProposed;
		private double _PalletSpacesInProposed;
		private double _PalletSpacesOutProposed;
		private double _WeightInProposed;
		private double _WeightOutProposed;
		private double _CubicInProposed;
		private double _CubicOutProposed;
		/// <summary>
		/// Actual quantities start at zero like the proposed ones, so this class alone cannot tell
		/// a zero apart from an unrecorded value.
		/// </summary>
		private double _ItemsInActual;
		private double _ItemsOutActual;
		private double _PalletsInActual;
		private double _PalletsOutActual;
		private double _PalletSpacesInActual;
		private double _PalletSpacesOutActual;
		private double _WeightInActual;
		private double _WeightOutActual;
		private double _CubicInActual;
		private double _CubicOutActual;
		/// <summary>
		/// StatusID and GPSStatusID are separate fields; updating one leaves the other unchanged.
		/// </summary>
		private long _StatusID;
		private System.DateTime _LastMovementDate;
		/// <summary>
		/// ConFromDepotID and ConToDepotID are stored on each tracking record separately from
		/// LocationReferenceID.
		/// </summary>
		private long _ConFromDepotID;
		private long _ConToDepotID;
		/// <summary>
		/// ManifestType starts at its type's default value until set.
		/// </summary>
		private e_ManifestType _ManifestType;
		/// <summary>
		/// ManifestFleetID and ManifestActivityID are separate IDs, with no link enforced between
		/// them.
		/// </summary>
		private long _ManifestFleetID;
		/// <summary>
		/// OrderPosition is an int with no range check.
		/// </summary>
		private int _OrderPosition;
		private long _ManifestActivityID;
		/// <summary>
		/// CNItemLineID is held apart from ConsignmentLineID.
		/// </summary>
		private long _CNItemLineID;
		/// <summary>
		/// PrimaryTrackingUM is free text that starts empty. Nothing here ties it to the item,
		/// pallet, weight or cubic figures.
		/// </summary>
		private string _PrimaryTrackingUM = "";
		/// <summary>
		/// The SQL ID strings start empty, unlike _SQL_ConsignmentID on
		/// cls_TMS_ConsignmentPlanning, which starts null.
		/// </summary>
		private string __SQL_ConsignmentID = "";
		private string __SQL_ConsignmentLineID = "";
		/// <summary>
		/// LocalManifestCalculationMethodID and GPSStatusID are plain IDs that start at zero.
		/// </summary>
		private long _LocalManifestCalculationMethodID;
		private long _GPSStatusID;
		/// <summary>
		/// LastMovementDate and ActualArrivalTime default to DateTime.MinValue.
		/// </summary>
		private System.DateTime _ActualArrivalTime;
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

		public long PrevTrackingID
		{
			get
			{
				return _PrevTrackingID;
			}
			set
			{
				_PrevTrackingID = value;
			}
		}

		public long NextTrackingID
		{
			get
			{
				return _NextTrackingID;
			}
			set
			{
				_NextTrackingID = value;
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

		public double ItemsInProposed
		{
			get
			{
				return _ItemsInProposed;
			}
			set
			{
				_ItemsInProposed = value;
			}
		}

		public double ItemsOutProposed
		{
			get
			{
				return _ItemsOutProposed;
			}
			set
			{
				_ItemsOutProposed = value;
			}
		}

		public double PalletsInProposed
		{
			get
			{
				return _PalletsInProposed;
			}
			set
			{
				_PalletsInProposed = value;
			}
		}

		public double PalletsOutProposed
		{
			get
			{
				return _PalletsOutProposed;
			}
			set
			{
				_PalletsOutProposed = value;
			}
		}

		public double PalletSpacesInProposed
		{
			get
			{
				return _PalletSpacesInProposed;
			}
			set
			{
				_PalletSpacesInProposed = value;
			}
		}

		public double PalletSpacesOutProposed
		{
			get
			{
				return _PalletSpacesOutProposed;
			}
			set
			{
				_PalletSpacesOutProposed = value;
			}
		}

		public double WeightInProposed
		{
			get
			{
				return _WeightInProposed;
			}
			set
			{
				_WeightInProposed = value;
			}
		}

		public double WeightOutProposed
		{
			get
			{
				return _WeightOutProposed;
			}
			set
			{
				_WeightOutProposed = value;
			}
		}

		public double CubicInProposed
		{
			get
			{
				return _CubicInProposed;
			}
			set
			{
				_CubicInProposed = value;
			}
		}

		public double CubicOutProposed
		{
			get
			{
				return _CubicOutProposed;
			}
			set
			{
				_CubicOutProposed = value;
			}
		}

		public double ItemsInActual
		{
			get
			{
				return _ItemsInActual;
			}
			set
			{
				_ItemsInActual = value;
			}
		}

		public double ItemsOutActual
		{
			get
			{
				return _ItemsOutActual;
			}
			set
			{
				_ItemsOutActual = value;
			}
		}

		public double PalletsInActual
		{
			get
			{
				return _PalletsInActual;
			}
			set
			{
				_PalletsInActual = value;
			}
		}

		public double PalletsOutActual
		{
			get
			{
				return _PalletsOutActual;
			}
			set
			{
				_PalletsOutActual = value;
			}
		}

		public double PalletSpacesInActual
		{
			get
			{
				return _PalletSpacesInActual;
			}
			set
			{
				_PalletSpacesInActual = value;
			}
		}

		public double PalletSpacesOutActual
		{
			get
			{
				return _PalletSpacesOutActual;
			}
			set
			{
				_PalletSpacesOutActual = value;
			}
		}

		public double WeightInActual
		{
			get
			{
				return _WeightInActual;
			}
			set
			{
				_WeightInActual = value;
			}
		}

		public double WeightOutActual
		{
			get
			{
				return _WeightOutActual;
			}
			set
			{
				_WeightOutActual = value;
			}
		}

		public double CubicInActual
		{
			get
			{
				return _CubicInActual;
			}
			set
			{
				_CubicInActual = value;
			}
		}

		public double CubicOutActual
		{
			get
			{
				return _CubicOutActual;
			}
			set
			{
				_CubicOutActual = value;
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

		public long ConFromDepotID
		{
			get
			{
				return _ConFromDepotID;
			}
			set
			{
				_ConFromDepotID = value;
			}
		}

		public long ConToDepotID
		{
			get
			{
				return _ConToDepotID;
			}
			set
			{
				_ConToDepotID = value;
			}
		}

		public e_ManifestType ManifestType
		{
			get
			{
				return _ManifestType;
			}
			set
			{
				_ManifestType = value;
			}
		}

		public long ManifestFleetID
		{
			get
			{
				return _ManifestFleetID;
			}
			set
			{
				_ManifestFleetID = value;
			}
		}

		public int OrderPosition
		{
			get
			{
				return _OrderPosition;
			}
			set
			{
				_OrderPosition = value;
			}
		}

		public long ManifestActivityID
		{
			get
			{
				return _ManifestActivityID;
			}
			set
			{
				_ManifestActivityID = value;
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

		public string PrimaryTrackingUM
		{
			get
			{
				return _PrimaryTrackingUM;
			}
			set
			{
				_PrimaryTrackingUM = value;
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

		public string _SQL_ConsignmentLineID
		{
			get
			{
				return __SQL_ConsignmentLineID;
			}
			set
			{
				__SQL_ConsignmentLineID = value;
			}
		}

		public long LocalManifestCalculationMethodID
		{
			get
			{
				return _LocalManifestCalculationMethodID;
			}
			set
			{
				_LocalManifestCalculationMethodID = value;
			}
		}

		public long GPSStatusID
		{
			get
			{
				return _GPSStatusID;
			}
			set
			{
				_GPSStatusID = value;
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
	}
}
