/*
 * Records one picked batch line of a bulk pick slip: box number, product, serial or batch, dates,
 * grade, shipped and picked quantities, picked flag, unit of measure, package and bin location.
 */
namespace LANTAVIA.Entities
{
    public class cls_ServerSalesOrderBulkPickBatches
    {
        public long ID { get; set; }
        public int BoxNumber { get; set; }
        public long BulkPickSlipID { get; set; }
        public long ProductID { get; set; }
        public string SerialBatch { get; set; } = "";
        public DateTime UseByDate { get; set; }
        public DateTime MfgDate { get; set; }
        public long GradeID { get; set; }
        /// <summary>
        /// Quantities are doubles here, while consignment dimensions use decimal.
        /// </summary>
        public double QtyShipped { get; set; }
        public double QtyPicked { get; set; }
        public int PickedFlag { get; set; }
        public long ProductUOMID { get; set; }
        public long PackageID { get; set; }
        public long BinLocationID { get; set; }
    }
}
