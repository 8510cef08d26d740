/*
 * Holds how many of one container a batch card lists and how many are completed, as whole numbers,
 * with notes and a display code.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardContainer
    {
        #region DAO data
        public long ID { get; set; }
        public long BatchCardID { get; set; }
        public long ContainerID { get; set; }
        public int Qty { get; set; }
        public int QtyCompleted { get; set; }
        public string Notes { get; set; } = "";
        #endregion DAO data

        #region Computed Data
        public string _ContainerCode { get; set; } = "";
        #endregion
    }
}
