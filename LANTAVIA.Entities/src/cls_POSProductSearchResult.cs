/*
 * Holds one product search hit for the POS: its ID, code, description, SOH, unit and list price.
 */
namespace LANTAVIA.Entities
{
    public class cls_POSProductSearchResult
    {
        public long ID { get; set; }
        public string Code { get; set; }
        public string Description { get; set; }
        public long SOH { get; set; }
        public string Unit { get; set; }
        public double ListPrice { get; set; }
    }
}
