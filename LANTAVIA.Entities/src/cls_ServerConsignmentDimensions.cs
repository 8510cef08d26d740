/*
 * Holds the dimensions of one consignment line: item and pallet counts, weight, width, length,
 * height and cubic volume as decimals, a label-print flag, item-line and queue IDs and a deletion
 * flag.
 */
namespace LANTAVIA.Entities
{
    public class cls_ServerConsignmentDimensions
    {
        public long ID { get; set; }
        public long ConsignmentID { get; set; }
        public long ConsignmentLineID { get; set; }
        public decimal Items { get; set; }
        public decimal Pallets { get; set; }
        public decimal Weight { get; set; }
        public decimal Width { get; set; }
        public decimal Length { get; set; }
        public decimal Cubic { get; set; }
        public decimal Height { get; set; }
        public int PrintLabelsFlag { get; set; }
        public int CNItemLineID { get; set; }
        public int ServerQueueID { get; set; }
        public bool IsDeletionFlag { get; set; }
        /// <summary>
        /// The only nullable string here; with no initializer it starts null.
        /// </summary>
        public string? LineReference { get; set; }

        
    }
}
