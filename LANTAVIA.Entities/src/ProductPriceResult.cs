/*
 * Holds a simpler pricing outcome with one unit price, its effective date, a found flag, list
 * price, discount and message.
 */
namespace LANTAVIA.Entities
{
    public class ProductPriceResult
    {
        public decimal UnitPrice { get; set; }
        public DateTime EffectiveDate { get; set; }
        public bool PriceFound { get; set; }
        public decimal ListPrice { get; set; }
        public decimal DiscountPerc { get; set; }
        public string Message { get; set; } = "";
    }
}
