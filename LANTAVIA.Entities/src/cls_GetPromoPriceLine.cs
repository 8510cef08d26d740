/*
 * One line for a promotional pricing request, holding product, group, style, unit of measure,
 * quantity, prices, tax and discount figures, and underscore-prefixed working values such as
 * _IsProcessed and _OrigUnitPrice.
 */
namespace LANTAVIA.Entities
{
  public class cls_GetPromoPriceLine
  {
    /// <summary>
    /// A shallow copy is enough, because every member is a value type or string, so the copy shares
    /// nothing mutable with the source.
    /// </summary>
    public cls_GetPromoPriceLine Clone()
    {
      return (cls_GetPromoPriceLine)MemberwiseClone();
    }

    public long ID { get; set; }
        public long ProductID { get; set; }
        public long ProductGroupID { get; set; }
        public long ProductStyleID { get; set; }

        public long ParamUOMID { get; set; }
        public string ParamUOMDesc { get; set; } = "";
        public decimal Qty { get; set; }
        /// <summary>
        /// Starts at 1, while the other numeric members start at 0.
        /// </summary>
        public decimal _Multiplier { get; set; } = 1;
        public decimal UnitPrice { get; set; }
        public long TaxID { get; set; }
        public long PromotionPriceID { get; set; }
        public bool IsPrevOrder { get; set; } = false;
        public decimal ListPrice { get; set; } = 0;
        public bool IsManualPrice { get; set; } = false;
        public double DiscountAmount { get; set; } = 0;
        public double DiscPercentage { get; set; } = 0;
        public bool _IsProcessed { get; set; } = false;
        public decimal PromoDiscValue { get; set; } = 0;

        public decimal _OrigUnitPrice { get; set; } = 0;
    }

  
}
