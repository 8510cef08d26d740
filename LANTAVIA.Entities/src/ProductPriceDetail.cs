/*
 * Holds a smaller set of pricing inputs than IMS_PricingDetail: customer, product, product group,
 * unit of measure, date, quantity, incoterm, package type and receiver.
 */
namespace LANTAVIA.Entities
{
    public class ProductPriceDetail
    {
        public long CustomerID { get; set; }
        public long ProductID { get; set; }
        public long ProductGroupID { get; set; }
        public long UOMID { get; set; }
        public DateTime PricingDate { get; set; }
        public decimal Qty { get; set; }
        public long IncoTermID { get; set; }
        public long PackageTypeID { get; set; }
        public long RecieverID { get; set; }
    }
}
