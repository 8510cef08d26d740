/*
 * Holds one recipient entry of an SMS log: a telephone number and an external message ID, both
 * starting as empty strings.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for smslog line.
    /// </summary>
    public class cls_SMSLogLine
    {
        public long ID { get; set; }
        public string TelephoneNo { get; set; } = "";
        public string ExternalMessageID { get; set; } = "";
    }
}
