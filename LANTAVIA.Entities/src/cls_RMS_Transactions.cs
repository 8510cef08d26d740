/*
 * Logs one record transaction: date, type, acting and sign-out users, warehouse, location and a
 * reference ID.
 */
using LANTAVIA.Enums;

namespace LANTAVIA.Entities
{
    public class cls_RMS_Transactions
    {
        public Int64 ID { get; set; }
        public Int64 RecordID { get; set; }
        public Int64 ReferenceID { get; set; }
        public System.DateTime TransactionDate { get; set; }
        /// <summary>
        /// A plain int here, not the eRMS_TransactionType enum used in other classes.
        /// </summary>
        public System.Int32 TransactionType { get; set; }
        public Int64 TransactionUserID { get; set; }
        public Int64 SignoutUserID { get; set; }
        public Int64 WarehouseID { get; set; }
        public Int64 LocationID { get; set; }

    }
}
