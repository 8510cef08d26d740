/*
 * Ties a delivery run to one postcode and suburb, both starting as empty strings.
 */
namespace LANTAVIA.Entities
{
    public class cls_DeliveryRunPostCode
    {
        public long ID { get; set; }
        public long DeliveryRunID { get; set; }
        public string PostCode { get; set; } = "";
        public string Suburb { get; set; } = "";
    }
}
