/*
 * Holds one uploaded consignment cost row: a charge amount, invoice and consignment numbers, a
 * reversed marker and the subcontractor code as text. Subcontractor and consignment IDs and import
 * error text sit in underscore-prefixed members beside the matching text. Members are plain
 * accessors, so the IDs and the text numbers change independently.
 */
using System;
using LANTAVIA;

namespace LANTAVIA.Entities
{
	public class cls_TMS_ConsignmentCostUpload
	{

		private long _ID;
		/// <summary>
		/// Charges is a double here, while cls_TMS_SubcontractorInvoiceUpload stores its Charges as
		/// a decimal.
		/// </summary>
		private double _Charges;
		private DateTime _UploadDateTime;
		private string _InvoiceNo = "";
		private string _ConsignmentNo = "";
		private long __SubcontractorID;
		private long __ConsignmentID;
		/// <summary>
		/// Import errors start null, not empty, unlike the other strings in this class.
		/// </summary>
		private string __ImportErrors;
		private int _Reversed;
		private string _SubcontractorCode = "";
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

		public double Charges
		{
			get
			{
				return _Charges;
			}
			set
			{
				_Charges = value;
			}
		}

		public DateTime UploadDateTime
		{
			get
			{
				return _UploadDateTime;
			}
			set
			{
				_UploadDateTime = value;
			}
		}

		public string InvoiceNo
		{
			get
			{
				return _InvoiceNo;
			}
			set
			{
				_InvoiceNo = value;
			}
		}

		public string ConsignmentNo
		{
			get
			{
				return _ConsignmentNo;
			}
			set
			{
				_ConsignmentNo = value;
			}
		}

		public long _SubcontractorID
		{
			get
			{
				return __SubcontractorID;
			}
			set
			{
				__SubcontractorID = value;
			}
		}

		public long _ConsignmentID
		{
			get
			{
				return __ConsignmentID;
			}
			set
			{
				__ConsignmentID = value;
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

		public int Reversed
		{
			get
			{
				return _Reversed;
			}
			set
			{
				_Reversed = value;
			}
		}

		public string SubcontractorCode
		{
			get
			{
				return _SubcontractorCode;
			}
			set
			{
				_SubcontractorCode = value;
			}
		}
	}
}
