/*
 * Configures how one event type is delivered to a debtor or sender/receiver: the delivery and data
 * types, file naming and layout, FTP/SFTP or API settings, e-mail and SMS templates, and the
 * fields to send. The field list is a List that starts empty, so fields can be added in place.
 * Each cls_EventFieldSetup carries its own EventSetupID, which this class does not fill in from
 * ID.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// How an event type is sent to a debtor or sender/receiver: file, FTP/SFTP, API, e-mail or SMS (EventSetup table).
    /// </summary>
    public class cls_EventSetup
    {
        public long ID { get; set; }
        /// <summary>
        /// Active and FTPSecureFlag are int flags, while FileIncludesHeaders and UseSFTPFlag use
        /// YesNoType, so the two kinds are tested differently.
        /// </summary>
        public int Active { get; set; }
        public long APIAuthorisationTypeID { get; set; }
        public string APIKey { get; set; } = "";
        public string APIToken { get; set; } = "";
        public long DataTypeID { get; set; }
        public long DebtorID { get; set; }
        public long DeliveryTypeID { get; set; }
        public long EmailTemplateID { get; set; }
        /// <summary>
        /// Items are held by reference, so changing a field setup fetched from this list changes
        /// the entry in the list.
        /// </summary>
        public List<cls_EventFieldSetup> EventFieldSetupList { get; set; } = new List<cls_EventFieldSetup>();
        public long EventTypeID { get; set; }
        public string FieldSeparator { get; set; } = "";
        public string FileExtension { get; set; } = "";
        public YesNoType FileIncludesHeaders { get; set; }
        public string FileLocation { get; set; } = "";
        public string FileName { get; set; } = "";
        public int FTPSecureFlag { get; set; }
        public long ImageFormatID { get; set; }
        public string ImageSourceField { get; set; } = "";
        public DateTime LastUpdated { get; set; }
        public long LastUserID { get; set; }
        public string Password { get; set; } = "";
        public long SenderReceiverID { get; set; }
        /// <summary>
        /// SFTPAuthorisationTypeID and APIAuthorisationTypeID are separate keys, so one setup holds
        /// its SFTP and API settings independently.
        /// </summary>
        public long SFTPAuthorisationTypeID { get; set; }
        public string SFTPPrivateKey { get; set; } = "";
        public string SFTPPrivateKeyPassphrase { get; set; } = "";
        public string SFTPServerFingerprint { get; set; } = "";
        public long SMSTemplateID { get; set; }
        public long TemplateID { get; set; }
        public string Url { get; set; } = "";
        public string UserName { get; set; } = "";
        public YesNoType UseSFTPFlag { get; set; }
        public bool _Deleted { get; set; }
        /// <summary>
        /// These members hold the event type description and three enum values stored as long. This
        /// class does not derive them from EventTypeID, DataTypeID or DeliveryTypeID, so they stay
        /// at "" and 0 until they are set.
        /// </summary>
        public string _EventTypeDesc { get; set; } = "";
        public long _EventTypeEnum { get; set; }
        public long _NotificationDataTypeEnum { get; set; }
        public long _NotificationDeliveryTypeEnum { get; set; }
    }
}
