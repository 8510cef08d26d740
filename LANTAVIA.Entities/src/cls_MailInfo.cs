/*
 * Gathers what is needed to send one email: SMTP server and port, credentials, addresses, subject,
 * body and attachments.
 */
using System.Collections.Generic;
using System.Net.Mail;

namespace LANTAVIA.Entities
{
    public class cls_MailInfo
    {
        public string ServerIPAddress { get; set; } = "";
        /// <summary>
        /// Port 25 is the standard SMTP port; by default SSL is off and the body is treated as
        /// HTML.
        /// </summary>
        public int SMTPServerPortNo { get; set; } = 25;
        public string Username { get; set; } = "";
        public string Password { get; set; } = "";
        public string Sender { get; set; } = "";
        public string Receiver { get; set; } = "";
        public string CC { get; set; } = "";
        public string BCC { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public bool IsHTML { get; set; } = true;
        public bool EnableSSL { get; set; } = false;
        public bool UseDefaultAuthentication { get; set; } = false;
        /// <summary>
        /// The list starts empty and holds System.Net.Mail.Attachment objects, which implement
        /// IDisposable.
        /// </summary>
        public List<Attachment> Attachments { get; set; } = new List<Attachment>();
    }
}
