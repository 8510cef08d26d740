/*
 * Links one invoice, by ID and optional number, to an FCM register header.
 */
using System.ComponentModel.DataAnnotations;

namespace LANTAVIA.Entities
{
    public class cls_FCMRegisterDetail
    {
        public long ID { get; set; }
        public long FCMRegisterHeaderID { get; set; }
        public long InvoiceID { get; set; }
        public string? _InvoiceNo { get; set; }
    }
}
