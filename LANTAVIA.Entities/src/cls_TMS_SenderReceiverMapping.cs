/*
 * Maps an address code to a sender/receiver record, with a description, active state, and entry
 * and update stamps. The properties are plain accessors, and nothing here checks that an address
 * code maps to only one record.
 */
using System;
using LANTAVIA;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
	public class cls_TMS_SenderReceiverMapping
	{

		private long _ID;
		private long _SenderReceiverID;
		private string _AddressCode = "";
		private long _EnteredByID;
		private DateTime _EnteredDate;
		private string _Description = "";
		private DateTime _Lastupdated;
		private long _LastUserID;
		/// <summary>
		/// New mappings start active. The update stamp is spelled Lastupdated here, with a
		/// lower-case u, so references to it must use that spelling.
		/// </summary>
		private YesNoType _Active = YesNoType.Yes;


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

		public long SenderReceiverID
		{
			get
			{
				return _SenderReceiverID;
			}
			set
			{
				_SenderReceiverID = value;
			}
		}

		public string AddressCode
		{
			get
			{
				return _AddressCode;
			}
			set
			{
				_AddressCode = value;
			}
		}

		public long EnteredByID
		{
			get
			{
				return _EnteredByID;
			}
			set
			{
				_EnteredByID = value;
			}
		}

		public DateTime EnteredDate
		{
			get
			{
				return _EnteredDate;
			}
			set
			{
				_EnteredDate = value;
			}
		}

		public string Description
		{
			get
			{
				return _Description;
			}
			set
			{
				_Description = value;
			}
		}

		public DateTime Lastupdated
		{
			get
			{
				return _Lastupdated;
			}
			set
			{
				_Lastupdated = value;
			}
		}

		public long LastUserID
		{
			get
			{
				return _LastUserID;
			}
			set
			{
				_LastUserID = value;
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
	}
}
