/*
 * Holds one component of a kit product: the product's ID, code and description, its kit group,
 * sequence and quantity, a used count, and receipt and mandatory flags.
 */
namespace LANTAVIA.Entities
{
    public class cls_POSKitProduct
    {
        public string KitProductGroup { get; set; }
        public long ProductID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public long Sequence { get; set; }
        public long Qty { get; set; }
        public int Used { get; set; }
        public bool ShowOnReceipt { get; set; }
        public bool Mandatory { get; set; }
    }
}
