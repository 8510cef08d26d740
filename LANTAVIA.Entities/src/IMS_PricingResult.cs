/*
 * Holds the outcome of one pricing lookup: list and unit prices, each with an effective date and a
 * found flag, plus system price, discount, tax, total and the keys of the records the price came
 * from.
 */
namespace LANTAVIA.Entities
{
    public class IMS_PricingResult
    {
        public decimal ListPrice { get; set; }
        public DateTime ListPriceEffectiveDate { get; set; }
        /// <summary>
        /// ListPrice reads 0 both when it was never set and when it was set to zero; this bool is a
        /// separate signal a caller can check.
        /// </summary>
        public bool ListPriceFound { get; set; }

        public decimal UnitPrice { get; set; }
        public DateTime UnitPriceEffectiveDate { get; set; }
        public bool UnitPriceFound { get; set; }
        public DateTime UnitPriceEndDate { get; set; }
        public decimal SystemPrice { get; set; }
        public decimal DiscountPerc { get; set; }
        public decimal TaxAmount { get; set; }
        public decimal TaxRate { get; set; }

        public decimal TotalAmount { get; set; }

        public bool CataloguePrice { get; set; }

        public long PricingEffectiveID { get; set; }
        public long ProductID { get; set; }
        public long ParamUOMID { get; set; }
        public long PricingHeaderID { get; set; }
        /// <summary>
        /// Starts empty, not null.
        /// </summary>
        public string Message { get; set; } = "";
    }
}
