/*
 * Holds an SMS template: message text, what it is for, which telephone type receives it, the SMS
 * setup it uses and an Active yes/no flag.
 */
using System;
using System.Collections.Generic;
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    /// <summary>
    /// Entity for smstemplate.
    /// </summary>
    public class cls_SMSTemplate
    {
        public long ID { get; set; }
        public long TemplateForID { get; set; }
        public string Message { get; set; } = "";
        public long ReceiverTelephoneTypeID { get; set; }
        public long SMSSetupID { get; set; }
        public YesNoType Active { get; set; }
    }
}
