/*
 * Holds a sender/receiver record for synchronisation through cls_Sync. The class-level Table
 * attribute names the SenderReceiver table with IsSync set, and each member's Field attribute
 * marks whether that member takes part. The address, debtor and creditor IDs also name a dependant
 * class and a GUID lookup table. The record's own ID, the area, sales and run IDs, the contact
 * arrays and the child lists carry Sync = false. The constructor and initialisers keep the contact
 * arrays, address and lists non-null on a fresh object, and Clone builds a copy that shares some
 * state with the original.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities {
	[cls_Sync.Table ("SenderReceiver", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
	public class cls_SenderReceiver : cls_Sync {
		// ----------
		// INTEGER
		// ----------
		[cls_Sync.Field (Sync = false)]
		public long ID { get; set; }
		[cls_Sync.Field (Sync = true, DependantClass = "LANTAVIA.Entities.cls_Address", GUIDLookup = true, GUIDLookupTable = "Address")]
		public long AddressID { get; set; }
		[cls_Sync.Field (Sync = true, DependantClass = "LANTAVIA.Entities.cls_Debtor", GUIDLookup = true, GUIDLookupTable = "Debtor")]
		public long DebtorID { get; set; }
		[cls_Sync.Field (Sync = true, DependantClass = "LANTAVIA.Entities.cls_Creditor", GUIDLookup = true, GUIDLookupTable = "Creditor")]
		public long CreditorID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long PickupDeliveryAreaID { get; set; }
		[cls_Sync.Field (Sync = true)]
		public DateTime DateCreated { get; set; }
		[cls_Sync.Field (Sync = true)]
		public long CreatedByID { get; set; }
		[cls_Sync.Field (Sync = true)]
		public DateTime LastUpdated { get; set; }
		[cls_Sync.Field (Sync = true)]
		public long UpdatedByID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long SalesmanID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long SalesAreaID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long DealerID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long DeliveryRunID { get; set; }
		[cls_Sync.Field (Sync = true)]
		public int DropSequence { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long ChargeZoneID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long FreightTypeID { get; set; }
		[cls_Sync.Field (Sync = true)]
		public YesNoType PreDeliveryConfirmation { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long SalesWarehouseID { get; set; }
		[cls_Sync.Field (Sync = true)]
		public YesNoType MergeBackOrdersFlag { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long SubcontractorChargeAccountID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long SubContractorCalculationAccountID { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long SenderReceiverGroupID { get; set; }
		[cls_Sync.Field (Sync = true)]
		public YesNoType DirectDeliveryFlag { get; set; }
		[cls_Sync.Field (Sync = false)]
		public long ConsignmentPickupOptionID { get; set; }

		[cls_Sync.Field (Sync = true)]
		public YesNoType ExciseDoesNotApply { get; set; }
		[cls_Sync.Field (Sync = true)]
		public YesNoType HandUnloadFlag { get; set; }
		[cls_Sync.Field (Sync = true)]
		public YesNoType TailLiftFlag { get; set; }
		[cls_Sync.Field (Sync = true)]
		public YesNoType DangerousGoodsFlag { get; set; }
		[cls_Sync.Field (Sync = false)]
		public cls_Telephone[] Telephone { get; set; }
		[cls_Sync.Field (Sync = false)]
		public cls_Email[] Email { get; set; }
		/// <summary>
		/// Sync is off for this member; it holds a second DeliveryRunID value that changes only
		/// when set directly.
		/// </summary>
		[cls_Sync.Field (Sync = false)]
		public long _OrigDeliveryRunID { get; set; }

		/// <summary>
		/// Does not clone charges (there is no need).
		/// </summary>
		/// <returns></returns>
		public cls_SenderReceiver Clone ()
		{
			cls_SenderReceiver f;
			// MemberwiseClone copies every field, so reference members such as SenderReceiverDepot
			// and _typDeliveryChargeAccounts stay shared between the clone and the original; only
			// the members replaced below get their own objects.
			f = (cls_SenderReceiver)this.MemberwiseClone ();
			// The null checks are needed because the setters accept null, even though the
			// constructor and initialiser start these members non-null.
			if (this.Address != null) {
				f.Address = this.Address.Clone ();
			}
			// Array.Clone makes a new array holding the same cls_Telephone and cls_Email elements.
			// Replacing an element in the clone's array leaves the original untouched, but
			// changing an element object is seen by both.
			if (this.Telephone != null) {
				f.Telephone = (cls_Telephone[])this.Telephone.Clone ();
			}
			if (this.Email != null) {
				f.Email = (cls_Email[])this.Email.Clone ();
			}
			return f;
		}

		// ----------
		// BOOLEAN
		// ----------
		[cls_Sync.Field (Sync = true)]
		public YesNoType DebtorDefault;
		[cls_Sync.Field (Sync = true)]
		public YesNoType CreditorDefault { get; set; }
		// ----------
		// STRING
		// ----------
		[cls_Sync.Field (Sync = true)]
		public string Code { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string Name { get; set; } = "";
		/// <summary>
		/// ContactPerson, DebtorDefault and DefaultFileLocation are public fields rather than
		/// properties, although they carry the same Field attribute.
		/// </summary>
		[cls_Sync.Field (Sync = true)]
		public string ContactPerson = "";
		[cls_Sync.Field (Sync = true)]
		public string Notes { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public YesNoType Active { get; set; } = YesNoType.Yes; // Active.1, Inactive.0
		[cls_Sync.Field (Sync = true)]
		public string UserDef1 { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string UserDef2 { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string UserDef3 { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string UserDef4 { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string VendorNumber { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string SpecialInstructions { get; set; } = "";
		[cls_Sync.Field (Sync = true)]
		public string DefaultFileLocation = "";
		/// <summary>
		/// Address starts as a new cls_Address, so AddressID and Address can disagree until a
		/// caller sets both.
		/// </summary>
		[cls_Sync.Field (Sync = false)]
		public cls_Address Address { get; set; } = new cls_Address ();
		[cls_Sync.Field (Sync = false)]
		public List<cls_SenderReceiverDepot> SenderReceiverDepot { get; set; } = new List<cls_SenderReceiverDepot> ();
		// ----------
		// OTHER OBJECTS
		// ----------        
		[cls_Sync.Field (Sync = false)]
		public List<cls_DeliveryChargeAccount> _typDeliveryChargeAccounts { get; set; } = new List<cls_DeliveryChargeAccount> ();

		/// <summary>
		/// The constructor sets both contact arrays to empty arrays, so code can read
		/// Telephone.Length or loop over Email on a new record without a null check.
		/// </summary>
		public cls_SenderReceiver ()
		{
			Telephone = new cls_Telephone[0];
			Email = new cls_Email[0];
		}
	}
}
