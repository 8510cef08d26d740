/*
 * Describes one queue entry: reference type and ID, user, log time, action code, processing and
 * suspended flags, attempt count and printer area.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_ServerQueue
    {
        public long ID { get; set; }
        public eServerQueueReferenceType ReferenceTypeEnum { get; set; }
        public long ReferenceID { get; set; }
        public long UserID { get; set; }
        public DateTime LogWhen { get; set; }
        /// <summary>
        /// ActionEnum is a plain int, not an enum type.
        /// </summary>
        public int ActionEnum { get; set; }
        public YesNoType CurrentlyProcessing { get; set; }
        public int NumberAttempts { get; set; }
        public YesNoType SuspendedFlag { get; set; }
        public long PrinterAreaID { get; set; }
    }
}
