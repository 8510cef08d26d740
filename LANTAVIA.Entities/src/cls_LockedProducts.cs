/*
 * Holds a row ID, a product ID and a sender-receiver ID, which defaults to 0.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_LockedProducts
    {
        public Int64 ID { get; set; }
        public Int64 ProductID { get; set; }
        public Int64 SenderReceiverID { get; set; } = 0;
    }
}
