/*
 * Data record noting when one referenced item was synced, linked to a job log through JogLogID.
 */
using LANTAVIA.Enums;
using System;

namespace LANTAVIA.Entities
{
    public class cls_SYN_Records
    {
        public Int64 ID { get; set; }
        public Int64 JogLogID { get; set; }
        public Int64 ReferenceTypeID { get; set; }
        public Int64 ReferenceID { get; set; }
        public DateTime SyncDateTime { get; set; }
    }
}
