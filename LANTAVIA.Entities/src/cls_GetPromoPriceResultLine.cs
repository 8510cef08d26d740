namespace LANTAVIA.Entities
{
  /// <summary>
  /// Shape of the entries held in NewLines and UpdateLines of cls_GetPromoPriceResult.
  /// </summary>
  public class cls_GetPromoPriceResultLine
  {

    /// <summary>
    /// The ID to save the line using
    /// </summary>
    public long ID { get; set; }
    /// <summary>
    /// The Product ID to use
    /// </summary>
    public long ProductID { get; set; }
        public string ProductDesc { get; set; } = "";

        /// <summary>
        /// The only member here with no summary.
        /// </summary>
        public long Param_UOMID {get; set;}
        /// <summary>
        /// the Qty to use
        /// </summary>
        public decimal Qty { get; set; }
        /// <summary>
        /// the Unit Price to use
        /// </summary>
        public decimal UnitPrice { get; set; }
    /// <summary>
    /// The Tax ID to use
    /// </summary>
    public long TaxID { get; set; }
    /// <summary>
    /// The Promotion ID to use
    /// </summary>
    public long PromotionPriceID { get; set; }

    }
}
