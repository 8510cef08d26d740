/*
 * Holds one telephone number of some type, linked to a record through ReferenceType and
 * ReferenceID and flagged as default or not.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// One row of the [Telephone] table.
    /// </summary>
    public class cls_Telephone
    {
        public long ID { get; set; }
        public long TelephoneTypeID { get; set; }
        public string TelephoneNo { get; set; } = "";
        public YesNoType IsDefault { get; set; }
        public ReferenceType ReferenceType { get; set; }
        public long ReferenceID { get; set; }
        /// <summary>
        /// A string field kept beside the numeric ReferenceID.
        /// </summary>
        public string _SQL_ReferenceID { get; set; } = "";
        public string Description { get; set; } = "";
        public string _TelephoneTypeCode { get; set; } = "";
        public string _TelephoneTypeDesc { get; set; } = "";
        /// <summary>
        /// A plain bool, unlike IsDefault, which uses YesNoType.
        /// </summary>
        public bool _IsDeleted { get; set; }
    }
}
