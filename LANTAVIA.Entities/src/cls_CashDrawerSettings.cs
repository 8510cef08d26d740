/*
 * Two unrelated data holders. One carries an outgoing and incoming message with its parsed parts,
 * status and result. The other holds serial-port settings and a character string, and neither has
 * any behaviour.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_AAE_RFIDMessage
    {
        public String OutgoingMessage { get; set; }
        public String IncomingMessage { get; set; }
        public Int32 MessageLength { get; set; }
        public String MessageType { get; set; }
        public String IncomingData { get; set; }
        public Int32 DataLength { get; set; }
        public String ProcessedMessage { get; set; }
        public String ResponseData { get; set; }
        public String Status { get; set; }
        /// <summary>
        /// Result starts false, while the string properties above have no initializer and stay null
        /// until assigned.
        /// </summary>
        public Boolean Result { get; set; } = false;

    }
    public class cls_CashDrawerSettings
    {
        public int Port { get; set; }
        public int BaudRate { get; set;}
        public int DataBits { get; set;}
        public int Parity { get; set;}
        public int StopBits { get; set;}
        public string Characters { get; set;} = "";
        public int BufferSize { get; set; }


    }
}
