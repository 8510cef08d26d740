/*
 * Links a manifest and bulk slip with an int short label verification flag.
 */
namespace LANTAVIA.Entities
{
    public class cls_ServerLabelVerification
    {
        public long ID { get; set; }
        public long ManifestID { get; set; }
        public long BulkSlipID { get; set; }
        public int ShortLabelVerifyFlag { get; set; }
    }
}
