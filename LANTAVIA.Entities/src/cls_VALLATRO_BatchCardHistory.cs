/*
 * Records one logged action on a batch card: when it happened, the action type as a plain int, and
 * the user.
 */
using System;

namespace LANTAVIA.Entities
{
    public class cls_VALLATRO_BatchCardHistory
    {
        #region DAO data
        public long ID { get; set; }
        public DateTime LogWhen { get; set; }
        public int ActionType { get; set; }
        public long UserID { get; set; }
        public long BatchCardID { get; set; }
        #endregion DAO data
    }
}
