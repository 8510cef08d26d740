/*
 * Sync entity for an email address attached to another record, which is identified by ReferenceID
 * together with ReferenceType. The email type is a PARAM lookup, the underscore-prefixed
 * properties stay out of sync, and Clone gives a shallow copy.
 */
using System;
using LANTAVIA.Enums;


namespace LANTAVIA.Entities
{
    /// <summary>
    /// Email business entity class that maps the [Email] table
    /// </summary>
	[Serializable]
    [cls_Sync.Table("Email", IsSync = true, SyncType = "LANTAVIA.Entities.cls_Sync")]
    public class cls_Email : cls_Sync
    {

        #region ----- Attribute -----
        [cls_Sync.Field(Sync = false)]public long ID { get; set; }
		[cls_Sync.Field(Sync = true)]public string EmailAddress { get; set; } = "";

        [cls_Sync.Field(Sync = true)]public string Description { get; set; } = "";

        [cls_Sync.Field(Sync = true, GUIDLookup = true, GUIDLookupTable = "PARAM", DependantClass = "Param.EMAIL_TYPE")]
        public long EmailTypeID { get; set; }

		/// <summary>
		/// LookUpFieldName ties this ID to the ReferenceType member, and IgnoreValidation is set on
		/// it.
		/// </summary>
		[cls_Sync.Field(Sync = true, LookUpFieldName = "ReferenceType", IgnoreValidation = true)]
        public long ReferenceID { get; set; }

        /// <summary>
        /// The enum is looked up in Param.REFERENCE_TYPE, with NumField1 as the lookup field and
        /// NumField2 as the reference-table field.
        /// </summary>
        [cls_Sync.Field(Sync = true, LookupTableName = "Param.REFERENCE_TYPE", LookupTableFieldName = "NumField1", LookupReferenceTableFieldName = "NumField2")]
        public ReferenceType ReferenceType { get; set; }

        [cls_Sync.Field(Sync = true)]
        public int IsDefault { get; set; }

        [cls_Sync.Field(Sync = false)]
        public string _SQL_ReferenceID { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public string _EmailTypeCode { get; set; } = "";

        [cls_Sync.Field(Sync = false)]
        public bool _IsDeleted { get; set; }
		#endregion
		#region ----- Constructors -----
		public cls_Email()
        {
            

        }
        #endregion

        #region ----- Business Logic ------

        
		/// <summary>
		/// Shallow copy. All members are values or strings, so edits to the copy stay separate from
		/// the original.
		/// </summary>
		public cls_Email Clone()
		{
			// Returns a clone of the object
			return (cls_Email)this.MemberwiseClone();
		}
		#endregion


	}

}
