/*
 * Sync entity for company details: names, contacts, phone, fax, email, ABN, web address, branch,
 * and links to two addresses, a bank account, a currency, a GST method and the last updating user.
 * Each link is a long whose Field attribute sets GUIDLookup with a lookup table and a dependant
 * class, either an entity class or a PARAM parameter class. The matching objects, where present,
 * sit in properties marked Sync=false.
 */
using System;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Company business entity class that maps the [CompanyInfo] table
    /// </summary>
    [cls_Sync.Table("CompanyInfo", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_CompanyInfo : cls_Sync
    {
        #region ------ Attributes ------

        [cls_Sync.Field(Sync = false)]
        public long ID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string Name { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string TradingName { get; set; } = "";

        /// <summary>
        /// Both address links point into the Address table with cls_Address as the dependant class.
        /// Nothing in this class keeps them in step with the PostalAddress and OperationAddress
        /// objects below.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Address", GUIDLookup = true, GUIDLookupTable = "Address")]

        public long PostalAddressID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string PostalContact { get; set; } = "";

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_Address", GUIDLookup = true, GUIDLookupTable = "Address")]

        public long OperationAddressID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string OperationContact { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string TelephoneNo { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string FaxNo { get; set; } = "";
        
        [cls_Sync.Field(Sync = true)]
        public string EmailAddress { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string ABN { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public string WebAddress { get; set; } = "";

        [cls_Sync.Field(Sync = true)]
        public DateTime LastUpdated { get; set; }

        /// <summary>
        /// Links to the User table, with cls_User as the dependant class.
        /// </summary>
        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_User", GUIDLookup = true, GUIDLookupTable = "User")]

        public long UpdatedByID { get; set; }

        /// <summary>
        /// GST method and operating currency are both PARAM lookups, under GST_PAYMENT_METHOD and
        /// CURRENCY_TYPE.
        /// </summary>
        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.GST_PAYMENT_METHOD")]

        public long GSTTypeID { get; set; }

        [cls_Sync.Field(Sync = true)]
        public string CompBranch { get; set; } = "";

        [cls_Sync.Field(Sync = true, DependantClass = "LANTAVIA.Entities.cls_FMS_BankAccount", GUIDLookup = true, GUIDLookupTable = "FMS_BankAccount")]

        public long BankAccountID { get; set; }

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.CURRENCY_TYPE")]

        public long OperCurrencyID { get; set; }

		/// <summary>
		/// Has no initialiser, so it is null until assigned. The two address objects below start as
		/// empty instances instead.
		/// </summary>
		[cls_Sync.Field(Sync = false)]
		public cls_FMS_BankAccount _BankAccount { get; set; }

        /// <summary>
        /// Starts as a new cls_Address, so it is not null on a freshly built company.
        /// </summary>
        [cls_Sync.Field(Sync = false)]
        public cls_Address PostalAddress { get; set; } = new cls_Address();

        [cls_Sync.Field(Sync = false)]
        public cls_Address OperationAddress { get; set; } = new cls_Address();
		#endregion
		#region ----- Constructors ------
		public cls_CompanyInfo()
        {
            

        }
        #endregion

    }
}
