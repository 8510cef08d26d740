/*
 * Data record registering a consignment number against a consignment and a sender-receiver, with a
 * status and creation audit fields.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_CNRegister
    {
        public Int64 ID { get; set; }
        public Int64 ConsignmentID { get; set; }
        public string ConsignmentNumber { get; set; } = "";
        public Int64 SenderReceiverID { get; set; }
        public Int64 StatusID { get; set; }
        public DateTime CreatedDate { get; set; }
        public Int64 CreatedBy { get; set; }
        /// <summary>
        /// Independent of StatusID; assigning it does not change StatusID.
        /// </summary>
        public Int64 _NewStatusID { get; set; }
    }
}
