/*
 * Holds one uploaded subcontractor invoice row: subcontractor code, invoice, manifest and
 * consignment numbers as text, a decimal charge, and processed and reversed markers.
 * Subcontractor, consignment and manifest IDs and import error text sit in underscore-prefixed
 * members. Members are plain accessors.
 */
using System;

namespace LANTAVIA.Entities
{
	public class cls_TMS_SubcontractorInvoiceUpload
	{

		private long _ID;
    public string SubcontractorCode { get; set; } = "";
    public string InvoiceNo { get; set; } = "";
    /// <summary>
    /// The initialiser runs for each new instance, so UploadDateTime is the local time at
    /// construction unless a caller overwrites it.
    /// </summary>
    public DateTime UploadDateTime { get; set; } = DateTime.Now;
    public string ManifestNo { get; set; } = "";
    public string ConsignmentNo { get; set; } = "";
    private decimal _Charges;
    /// <summary>
    /// Processed and Reversed are ints, so any integer can be stored; both start at zero.
    /// </summary>
    private int _Processed;
    private int _Reversed;
    private long __SubcontractorID;
    private long __ConsignmentID;
    private long __ManifestID;
    /// <summary>
    /// Import errors start null, unlike the text properties above, which start empty.
    /// </summary>
    private string __ImportErrors;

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

    public decimal Charges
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

    public int Processed
    {
      get
      {
        return _Processed;
      }
      set
      {
        _Processed = value;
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

		public long _ManifestID
		{
			get
			{
				return __ManifestID;
			}
			set
			{
				__ManifestID = value;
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
	}
}
