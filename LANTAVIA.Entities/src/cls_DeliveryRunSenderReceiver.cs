/*
 * Names one sender/receiver for a delivery run's list, with a deletion marker and code.
 */
namespace LANTAVIA.Entities
{
    public class cls_DeliveryRunSenderReceiver
    {
        public long SenderReceiverID { get; set; }
        public bool _IsDeleted { get; set; }
        public string _SenderReceiverCode { get; set; } = "";
    }
}
