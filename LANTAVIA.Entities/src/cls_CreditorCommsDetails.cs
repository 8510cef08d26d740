/*
 * Plain data holder for how one creditor receives documents; each setting is a long ID that starts
 * at zero.
 */
using System;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// How documents are sent to a creditor (CreditorCommsDetails table).
    /// </summary>
    public class cls_CreditorCommsDetails
    {
        public long ID { get; set; }
        public long AttachFileFormatTypeID { get; set; }
        public long CreditorID { get; set; }
        public long DeliveryMethodID { get; set; }
        public long EmailTypeID { get; set; }
        public long ExportMailingTypeID { get; set; }
        public long FaxTypeID { get; set; }
        public long TelephoneTypeID { get; set; }
        /// <summary>
        /// _IsDeleted starts false. _SQL_CreditorID holds the creditor as a string that starts
        /// empty, separate from the numeric CreditorID.
        /// </summary>
        public bool _IsDeleted { get; set; }
        public string _SQL_CreditorID { get; set; } = "";
    }
}
