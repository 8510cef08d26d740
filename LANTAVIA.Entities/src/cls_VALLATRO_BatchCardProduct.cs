/*
 * Holds one finished product of a batch card with its estimated, stock and picked quantities, all
 * as double.
 */
namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardProduct
    {
        #region DAO data
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public long ProductID { get; set; }
        public double EstimatedQty { get; set; }
        public long ProdAltUOMID { get; set; }
        public double SOHEstimatedQty { get; set; }
        public double SOHCompletedQty { get; set; }
        public double PickedQty { get; set; }
        #endregion DAO data

        #region Computed Data
        /// <summary>
        /// Not part of the stored region; defaults to false until set.
        /// </summary>
        public bool _IsDeleted { get; set; }
        #endregion Computed Data
    }
}
